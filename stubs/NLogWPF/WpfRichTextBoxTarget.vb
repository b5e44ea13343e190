' Stand-in for WpfRichTextBoxTarget of the NLogWPF package, which is not served here: an NLog
' target that writes each rendered event into a RichTextBox of an open WPF window. Only the members
' the program sets are written.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports NLog
Imports NLog.Targets

Namespace NLogWPF

    <Target("WpfRichTextBox")>
    Public Class WpfRichTextBoxTarget
        Inherits TargetWithLayout

        Public Property AutoScroll As Boolean

        ''' <summary>The x:Name of the RichTextBox.</summary>
        Public Property ControlName As String

        ''' <summary>The class name of the window that holds the RichTextBox.</summary>
        Public Property FormName As String

        ''' <summary>Past this many lines the oldest are dropped; 0 keeps all.</summary>
        Public Property MaxLines As Integer

        Public Property UseDefaultRowColoringRules As Boolean

        Protected Overrides Sub Write(logEvent As LogEventInfo)
            Dim app As Application = Application.Current
            If app Is Nothing Then Return
            Dim line As String = RenderLogEvent(Layout, logEvent)
            app.Dispatcher.BeginInvoke(Sub() Append(app, line, logEvent.Level))
        End Sub

        Private Sub Append(app As Application, line As String, level As LogLevel)
            Dim box As RichTextBox = Nothing
            For Each window As Window In app.Windows
                If window.GetType().Name = FormName Then box = TryCast(window.FindName(ControlName), RichTextBox)
                If box IsNot Nothing Then Exit For
            Next
            If box Is Nothing Then Return

            Dim paragraph As New Paragraph(New Run(line)) With {.Margin = New Thickness(0)}
            If UseDefaultRowColoringRules Then paragraph.Foreground = LevelBrush(level)
            box.Document.Blocks.Add(paragraph)
            Do While MaxLines > 0 AndAlso box.Document.Blocks.Count > MaxLines
                box.Document.Blocks.Remove(box.Document.Blocks.FirstBlock)
            Loop
            If AutoScroll Then box.ScrollToEnd()
        End Sub

        Private Shared Function LevelBrush(level As LogLevel) As Brush
            If level >= LogLevel.Error Then Return Brushes.Red
            If level = LogLevel.Warn Then Return Brushes.DarkOrange
            If level = LogLevel.Info Then Return Brushes.Black
            Return Brushes.Gray
        End Function
    End Class

End Namespace
