' Handles a later launch inside the running instance: it prints that launch's arguments and exits
' the application if any argument is "end".
Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            Console.WriteLine("二重起動されました")
            'Exit文が来たら、終了する
            Dim line As String
            For Each line In e.CommandLine
                Console.WriteLine(line)
                If line = "end" Then
                    System.Windows.Forms.Application.Exit()
                End If
            Next
            ' Leaves the running instance's window where it is.
            e.BringToForeground = False
        End Sub

    End Class

End Namespace
