''' <summary>
''' Stand-in for the Windows Scripting Runtime's FileSystemObject, for Linux under Mono, where
''' there is no COM: CreateObject("Scripting.FileSystemObject") in frmURL finds this class of the
''' program by its ProgId. Nothing calls a member of it.
''' </summary>
<Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
End Class
