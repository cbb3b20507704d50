Public Class UEnergyTestTests

    ' The uEnergyTest plans, one per path (CsKeysSpiFlash, CsKeysImgFile, NvmCustomEeprom, the
    ' 2/4/8-device burns repeat others with other values; NvmSpiFlashAltPios holds NvmSpiFlash), on the default SPI port and NVM size. The plans
    ' themselves check the error paths they rest on: bad XML databases and a failed open's invalid
    ' handle (CsKeysEeprom), short buffers (ReadKey, WriteKey), a read-only target
    ' (XuvFile), missing custom data and locked NVM (Nvm*).
    <Theory>
    <InlineData("CsKeysEeprom")>
    <InlineData("CsKeysXuvFile")>
    <InlineData("CsKeysKeyrFile")>
    <InlineData("CsKeysReadKey")>
    <InlineData("CsKeysWriteKey")>
    <InlineData("CsKeysMerge")>
    <InlineData("CsKeysCrossTarget")>
    <InlineData("CsKeysOtauApp")>
    <InlineData("NvmCustomSpiFlash")>
    <InlineData("NvmEeprom")>
    <InlineData("NvmSpiFlashAltPios")>
    <InlineData("16DeviceParallelEepromBurn")>
    Public Sub PlanPasses(ByVal plan As String)
        PlanRunner.AssertPlan(PlanRunner.RunPlan("uEnergyTest", plan), plan, True, 0)
    End Sub

    ' A wrong input ends the plan FAILED with the step that met it named, counted once.
    <Fact>
    Public Sub WrongInputsFailAtTheirStep()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "uet_inputs")
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        IO.Directory.CreateDirectory(folder)
        For Each f As String In IO.Directory.GetFiles(PlanRunner.TestFilesFolder)
            IO.File.Copy(f, IO.Path.Combine(folder, IO.Path.GetFileName(f)))
            IO.File.SetAttributes(IO.Path.Combine(folder, IO.Path.GetFileName(f)), IO.FileAttributes.Normal)
        Next
        IO.File.WriteAllText(IO.Path.Combine(folder, "special_csdb.xml"), "<csdb><key name=""x""")
        Try
            ' A merged key that does not match fails the merge plan, whatever the later reads give.
            Dim log As String
            For Each keyr As String() In {New String() {"0x0003", "0x0020", "ERROR: Value set in keyr file did not merge"},
                                          New String() {"0x0002", "0x0021", "ERROR: Explicit set to default in keyr file did not merge"}}
                IO.File.WriteAllText(IO.Path.Combine(folder, "read3.keyr"), "bdaddr = 0x0000 0x5B00 " & keyr(0) & vbLf & "crystal_ftrim = " & keyr(1) & vbLf)
                log = PlanRunner.RunPlan("uEnergyTest", "CsKeysMerge", testFiles:=folder)
                PlanRunner.AssertPlan(log, "CsKeysMerge", False, 1)
                Assert.Contains(keyr(2), log)
            Next

            IO.File.Delete(IO.Path.Combine(folder, "read2.keyr"))
            log = PlanRunner.RunPlan("uEnergyTest", "CsKeysKeyrFile", testFiles:=folder)
            PlanRunner.AssertPlan(log, "CsKeysKeyrFile", False, 1)
            Assert.Contains("uetCsCacheReadFromFile: FAILED (expected: 0 got: -40", log)

            log = PlanRunner.RunPlan("uEnergyTest", "CsKeysReadKey", testFiles:=folder)
            PlanRunner.AssertPlan(log, "CsKeysReadKey", False, 1)
            Assert.Contains("uetOpen: FAILED (expected: 0 got: -40", log)

            ' The input image must be read-only for the write-refusal step to run.
            log = PlanRunner.RunPlan("uEnergyTest", "CsKeysXuvFile", testFiles:=folder)
            PlanRunner.AssertPlan(log, "CsKeysXuvFile", False, 1)
            Assert.Contains("read1.xuv needs to be read-only", log)
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class
