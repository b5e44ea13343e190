Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class Application
    Private _Info As AssemblyInfo

    ''' <summary>The program's assembly info, read by the main window's title.</summary>
    Public ReadOnly Property Info As AssemblyInfo
        Get
            If _Info Is Nothing Then _Info = New AssemblyInfo(GetType(Application).Assembly)
            Return _Info
        End Get
    End Property
End Class
