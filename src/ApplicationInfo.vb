Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class Application
    ''' <summary>The program's assembly info, read by the main window's title.</summary>
    Public ReadOnly Property Info As New AssemblyInfo(GetType(Application).Assembly)
End Class
