''' <summary>
''' Runs the program's entry point on its own STA thread, closes the first open form once the
''' message loop goes idle, and checks that the settings instance raised SettingsSaving during that
''' shutdown.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub ClosingTheMainWindowSavesMySettings()
        ' Read the instance without the Default getter, so that the program's own start hooks the auto-save.
        Dim settings = CType(GetType(My.MySettings).GetField("defaultInstance", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), My.MySettings)
        Dim saved = False
        AddHandler settings.SettingsSaving, Sub(sender, e) saved = True
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Try
                    ' Idle fires once queued messages are handled, so the first open form closes
                    ' right after startup.
                    AddHandler Application.Idle, Sub(sender, e) If Application.OpenForms.Count > 0 Then Application.OpenForms(0).Close()
                    GetType(My.MySettings).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(60000), "the program did not exit")
        ' Exceptions are caught on the UI thread because they would not reach this thread
        ' otherwise.
        Assert.Null(failure)
        Assert.True(saved, "My.Settings was not saved at shutdown")
    End Sub

End Class
