Imports System.Globalization

Namespace TestControl

    ''' <summary>
    ''' One value a test takes, edited by the user as Text (hex for HEX32) and read by the test as
    ''' Value. Every type is unsigned, so a negative default keeps its low 32 bits: -4096 gives
    ''' 0xFFFFF000.
    ''' </summary>
    Public Class TestParameter

        Public Enum eDataType
            UINT16
            UINT32
            HEX32
        End Enum

        Private ReadOnly mDefault As Long
        Private mValue As Long

        Public Sub New(name As String, defaultValue As Long, dataType As eDataType, Optional allowedValues As Long() = Nothing)
            Me.Name = name
            Me.DataType = dataType
            Me.AllowedValues = allowedValues
            mDefault = defaultValue And &HFFFFFFFFL
            mValue = mDefault
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DataType As eDataType

        ''' <summary>
        ''' Nothing, or the only values offered (as a drop-down).
        ''' </summary>
        Public ReadOnly Property AllowedValues As Long()

        Public ReadOnly Property Value As Long
            Get
                Return mValue
            End Get
        End Property

        ''' <summary>
        ''' Setting text that does not fit the data type throws (OverflowException for a value out
        ''' of range, FormatException for no number) and keeps the old value.
        ''' </summary>
        Public Property Text As String
            Get
                Return If(DataType = eDataType.HEX32, String.Format("0x{0:X8}", mValue), mValue.ToString())
            End Get
            Set(value As String)
                value = value.Trim()
                Select Case DataType
                    Case eDataType.HEX32
                        If value.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then value = value.Substring(2)
                        mValue = UInt32.Parse(value, NumberStyles.HexNumber)
                    Case eDataType.UINT16
                        mValue = UInt16.Parse(value)
                    Case Else
                        mValue = UInt32.Parse(value)
                End Select
            End Set
        End Property

        Public Sub Reset()
            mValue = mDefault
        End Sub

    End Class

End Namespace
