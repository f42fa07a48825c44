''' <summary>
''' Opens albeVo's settings dialog (argument settei) or its URL dialog (argument url) the way a
''' caller does, and prints how it was closed.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dialog As Form = If(args(0) = "url", New albeVo.frmURL(), CType(New albeVo.frmSettei(), Form))
        Console.WriteLine(dialog.ShowDialog().ToString())
    End Sub
End Module
