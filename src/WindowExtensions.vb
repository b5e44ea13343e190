' Restores, clamps and saves WPF window placement through the WindowData entries in
' My.Application.AppConfig.Windows, keyed by a caller-chosen name. InitConfig should run for a
' name before SaveConfig, since SaveConfig reads the dictionary entry directly; MoveIntoView and
' SizeToFit keep a restored window within the virtual screen.
Imports System.Runtime.CompilerServices
Imports System.Windows

''' <summary>Provides extensions for the WPF <see cref="Window"/> class.</summary>
Public Module WindowExtensions

#Region "Public Methods"

    <Extension>
    Public Sub InitConfig(window As Window, name As String)
        If My.Application.AppConfig.Windows.ContainsKey(name) Then
            Dim info As WindowData = My.Application.AppConfig.Windows(name)
            ' A stored width of zero, the WindowData default, means no real size was saved, so the
            ' window keeps its designed placement.
            If info.Width > 0 Then
                window.Top = info.Top
                window.Left = info.Left
                window.Height = info.Height
                window.Width = info.Width
                window.WindowState = info.WindowState
            End If
        Else
            ' First use of a name records the window's current placement, so a later SaveConfig
            ' finds an entry to update.
            My.Application.AppConfig.Windows.Add(key:=name, value:=New WindowData With
                                                  {
                                                      .Height = window.Height,
                                                      .Left = window.Left,
                                                      .Top = window.Top,
                                                      .Width = window.Width,
                                                      .WindowState = window.WindowState
                                                  })
        End If
    End Sub

    <Extension>
    Public Sub MoveIntoView(window As Window)
        ' Bottom and right edges are pulled back first, then top and left; the later checks win,
        ' so a window larger than the screen ends up aligned to the top-left. E.g. virtual top 0,
        ' height 1080, window Top 900 and Height 400: Top becomes 680.
        If window.Top + window.Height > (SystemParameters.VirtualScreenTop + SystemParameters.VirtualScreenHeight) Then
            window.Top = (SystemParameters.VirtualScreenTop + SystemParameters.VirtualScreenHeight) - window.Height
        End If
        If window.Left + window.Width > (SystemParameters.VirtualScreenLeft + SystemParameters.VirtualScreenWidth) Then
            window.Left = (SystemParameters.VirtualScreenLeft + SystemParameters.VirtualScreenWidth) - window.Width
        End If
        If window.Top < SystemParameters.VirtualScreenTop Then
            window.Top = SystemParameters.VirtualScreenTop
        End If
        If window.Left < SystemParameters.VirtualScreenLeft Then
            window.Left = SystemParameters.VirtualScreenLeft
        End If
    End Sub

    <Extension>
    Public Sub SaveConfig(window As Window, name As String)
        ' Minimized placement is not saved, so the last normal or maximized placement is kept for
        ' next time.
        If window.WindowState <> WindowState.Minimized Then
            Dim info As WindowData = My.Application.AppConfig.Windows(name)
            If info IsNot Nothing Then
                info.Top = window.Top
                info.Left = window.Left
                info.Height = window.Height
                info.Width = window.Width
                info.WindowState = window.WindowState
            End If
        End If
    End Sub

    <Extension>
    Public Sub SizeToFit(window As Window)
        If window.Height > SystemParameters.VirtualScreenHeight Then
            window.Height = SystemParameters.VirtualScreenHeight
        End If
        If window.Width > SystemParameters.VirtualScreenWidth Then
            window.Width = SystemParameters.VirtualScreenWidth
        End If
    End Sub

#End Region

End Module
