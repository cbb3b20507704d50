' Hosts the main window, which embeds uEnergyTestControl1 and drives its start-up and shutdown.
' Start-up runs in order: OnLoad checks the required DLLs and ends the process if they fail, then
' OnShown shows the connection dialog and hands the chosen settings to the control as its
' transport. An About item is added to a context menu and, through user32 calls, to the window's
' system menu, where WndProc picks up its selection. Closing asks for confirmation while the
' tester interface is busy, then closes the tester interface and the control.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports DRANEBEX.HostTools.Common.Util

Public Class Testdialog

	''' <summary>
	''' Window and menu handles are declared as Integer, so Me.Handle is converted with ToInt32
	''' before the call.
	''' </summary>
	Private Declare Function GetSystemMenu Lib "user32" (ByVal hwnd As Integer, ByVal bRevert As Boolean) As Integer
	Private Declare Function AppendMenu Lib "user32" Alias "AppendMenuA" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpNewItem As String) As Integer

	Private Const MF_SEPARATOR As Integer = &H800
	Private Const WM_SYSCOMMAND As Integer = &H112
	''' <summary>
	''' Command ID of the appended system-menu item; WndProc matches WM_SYSCOMMAND's WParam against
	''' it.
	''' </summary>
	Private Const IDM_ABOUT As Integer = 1000
	Private Const IDS_ABOUT As String = "About uEnergyTest..."

	Private ReadOnly mContextMenu As System.Windows.Forms.ContextMenu
    Private ReadOnly mConnectionSettings As ConnectionSettings

	<STAThread()> _
	Public Shared Sub Main()
		' Runs the default instance from My.Forms, making this class the application's main form.
		Application.Run(My.Forms.Testdialog)
	End Sub

    Public Sub New()
        mContextMenu = New System.Windows.Forms.ContextMenu()
		' Created before InitializeComponent, so the settings already exist whenever
		' ConnectionAttempt or OnShown reads them.
		mConnectionSettings = New ConnectionSettings()	
        InitializeComponent()
    End Sub

    Private Sub menuAbout_Click(ByVal sender As Object, ByVal e As EventArgs)
		Using aboutBox As New Common.Dialogs.AboutDialog()
			aboutBox.ShowDialog()
		End Using
	End Sub

	Private Sub uEnergyTestControl1_ButtonCloseClick(ByVal sender As Object, ByVal e As EventArgs) Handles uEnergyTestControl1.ButtonCloseClick
		Me.Close()
	End Sub

	'=====================================================================
	' This callback handles enabling the Tester Interface mode
	'=====================================================================
	Private Sub uEnergyTestControl1_ConnectionAttempt(ByVal sender As Object, ByVal e As EventArgs) Handles uEnergyTestControl1.ConnectionAttempt
		' The title shows which mode the connection settings selected.
		If mConnectionSettings.TesterIfEnabled Then
			Me.Text = AssemblyInfo.Product() & " - Tester Interface Mode"
		Else
			Me.Text = AssemblyInfo.Product() & " - Test Command Mode"
		End If
	End Sub


    Protected Overrides Sub OnLoad(e As EventArgs)
		' IsDllValid fills this with the reason when the check fails.
		Dim dllCheckMessage As String = ""	' Error message in case resources not found

		' Before trying to load the form, we want to check that the critical resource files are present
		If uEnergyTestControl.IsDllValid(dllCheckMessage) Then
			' Set up the system menu
			Me.ContextMenu = mContextMenu
			Me.ContextMenu.MenuItems.Add(IDS_ABOUT)
			' The About item is the only item added, so it sits at index 0.
			AddHandler Me.ContextMenu.MenuItems(0).Click, AddressOf menuAbout_Click

			' Obtain the system menu handle
			Dim hSysMenu As Integer = GetSystemMenu(Me.Handle.ToInt32(), False)

			' append a separator and about string
			AppendMenu(hSysMenu, MF_SEPARATOR, 0, vbNullString)
			AppendMenu(hSysMenu, 0, IDM_ABOUT, IDS_ABOUT)
			' The help file is looked for in a help folder next to the executable.
			uEnergyTestControl1.HelpFilePath = Application.StartupPath & "\help\uenergytestapp.chm"
		Else
			' {0} is vbCrLf used twice, which puts a blank line between the heading and the
			' check's message. End then stops the process at once, so MyBase.OnLoad is never
			' reached.
			dllCheckMessage = String.Format("Program cannot continue{0}{0}{1}", vbCrLf, dllCheckMessage)
			MsgBox(dllCheckMessage, MsgBoxStyle.Critical)
			End
		End If

		MyBase.OnLoad(e)
	End Sub

    ''' <summary>
    ''' If the connection dialog closes with anything other than OK, End terminates the application
    ''' before a transport is set.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)

        ' Take a little gamble and launch the connection form as soon as the main form is shown visibly
        If mConnectionSettings.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
			End
		End If

		' The control receives its transport only after the user confirms the connection dialog.
		uEnergyTestControl1.Transport = mConnectionSettings

		MyBase.OnShown(e)
	End Sub

	''' <summary>
	''' Only a tester interface that is not idle prompts the user, and any answer but Yes cancels.
	''' When the close goes ahead, the tester interface is closed before the control, and then the
	''' base OnClosing runs. A cancelled close skips all three.
	''' </summary>
	Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        If uEnergyTestControl1.TesterIf IsNot Nothing Then
            If uEnergyTestControl1.TesterIf.Status <> UetTesterInterface.TestStatus.IDLE Then
                Dim userResponse As DialogResult

                userResponse = MessageBox.Show("Tester driven tests are in progress. " & _
                                               "Closing now may cause the test equipment to report errors." & vbCrLf & _
                                               " Continue?", _
                                               "Warning", _
                                               MessageBoxButtons.YesNo, _
                                               MessageBoxIcon.Exclamation)
                If userResponse <> Windows.Forms.DialogResult.Yes Then
                    e.Cancel = True
                End If
            End If
        End If

        If Not e.Cancel Then
            If (uEnergyTestControl1.TesterIf IsNot Nothing) Then
                uEnergyTestControl1.TesterIf.Close()
            End If
            uEnergyTestControl1.Close()

            MyBase.OnClosing(e)
        End If
	End Sub

	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		' Base processing comes first, then the About command is checked; other system commands
		' pass through unchanged.
		MyBase.WndProc(m)

		If m.Msg = WM_SYSCOMMAND Then
			Dim menuId As Integer = m.WParam.ToInt32()

			' see whether the About menu item was selected
			If menuId = IDM_ABOUT Then
				menuAbout_Click(Me, EventArgs.Empty)
			End If
		End If
	End Sub

End Class
