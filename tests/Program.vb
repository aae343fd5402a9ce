<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program's own set-up as My.Application does, with a data folder of the test's own.
''' </summary>
Friend Module Program
    Friend Function start_fresh(Optional ByVal answer As Action(Of dialogLicenseAgreement) = Nothing) As Boolean
        ' A fresh random path under the temp folder gives each start a config location that no
        ' earlier test has written to.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()))
        Return start_again(If(answer, AddressOf agree))
    End Function

    ''' <summary>
    ''' answer is given the license dialog whenever it shows.
    ''' </summary>
    Friend Function start_again(ByVal answer As Action(Of dialogLicenseAgreement)) As Boolean
        ' Idle fires while the message loop waits, and that is when a license dialog that has been
        ' shown can be answered.
        Dim idle As EventHandler = Sub(sender, e)
                                       For Each dialog In Application.OpenForms.OfType(Of dialogLicenseAgreement)().ToArray()
                                           answer(dialog)
                                       Next
                                   End Sub
        AddHandler Application.Idle, idle
        Try
            Return core.start()
        Finally
            ' Removed in Finally so the handler cannot answer dialogs during later starts.
            RemoveHandler Application.Idle, idle
        End Try
    End Function

    Friend Sub agree(ByVal dialog As dialogLicenseAgreement)
        dialog.ch1.Checked = True
        dialog.dsgrbtn.PerformClick()
    End Sub

    Friend Sub pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 10)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        ' Returns on timeout without failing, and the caller's assertions then report a condition
        ' that never became true.
        While Not done() AndAlso DateTime.Now < limit
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Friend Function stored_effects() As effects_available()
        ' Starts as Nothing, and callers test for Nothing to see whether "ef" has been stored yet.
        Dim stored As effects_available() = Nothing
        database.tryGet("ef", stored)
        Return stored
    End Function
End Module
