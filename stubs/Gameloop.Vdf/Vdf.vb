' Stand-in for the Gameloop.Vdf package, which is not served here: reads Valve's KeyValues text
' format (quoted keys and values, nested { } blocks, // comments). Only the members the program
' calls are written.
Imports System.Text
Imports Gameloop.Vdf.Linq

Namespace Gameloop.Vdf

    Public Class VdfConvert
        ''' <summary>Returns the root property of the text.</summary>
        Public Shared Function Deserialize(value As String) As VProperty
            Dim position As Integer = 0
            Dim root As VProperty = ReadProperty(value, position)
            If root Is Nothing Then Throw New FormatException("The text holds no key.")
            Return root
        End Function

        ''' <summary>Reads a key and its value; Nothing at the end of the text or of a block.</summary>
        Private Shared Function ReadProperty(text As String, ByRef position As Integer) As VProperty
            Dim key As String = ReadToken(text, position)
            If key Is Nothing Then Return Nothing
            SkipSpace(text, position)
            If position < text.Length AndAlso text(position) = "{"c Then
                position += 1
                Dim block As New VObject
                Do
                    Dim child As VProperty = ReadProperty(text, position)
                    If child Is Nothing Then Exit Do
                    block.Add(child)
                Loop
                SkipSpace(text, position)
                If position >= text.Length OrElse text(position) <> "}"c Then Throw New FormatException($"Block of '{key}' is not closed.")
                position += 1
                Return New VProperty(key, block)
            End If
            Dim value As String = ReadToken(text, position)
            If value Is Nothing Then Throw New FormatException($"Key '{key}' has no value.")
            Return New VProperty(key, New VValue(value))
        End Function

        ''' <summary>
        ''' Reads a quoted string as written, escapes left as they are; Nothing before a closing
        ''' brace or at the end.
        ''' </summary>
        Private Shared Function ReadToken(text As String, ByRef position As Integer) As String
            SkipSpace(text, position)
            If position >= text.Length OrElse text(position) = "}"c Then Return Nothing
            ' Unquoted keys and values throw here, unlike Gameloop.Vdf, whose reader also accepts
            ' unquoted tokens.
            If text(position) <> """"c Then Throw New FormatException($"Expected '""' at {position}.")
            position += 1
            Dim token As New StringBuilder
            Do While position < text.Length AndAlso text(position) <> """"c
                If text(position) = "\"c AndAlso position + 1 < text.Length Then
                    token.Append(text(position))
                    position += 1
                End If
                token.Append(text(position))
                position += 1
            Loop
            If position >= text.Length Then Throw New FormatException("String is not closed.")
            position += 1
            Return token.ToString()
        End Function

        Private Shared Sub SkipSpace(text As String, ByRef position As Integer)
            Do While position < text.Length
                If Char.IsWhiteSpace(text(position)) Then
                    position += 1
                ElseIf String.CompareOrdinal(text, position, "//", 0, 2) = 0 Then
                    Dim lineEnd As Integer = text.IndexOf(ControlChars.Lf, position)
                    position = If(lineEnd < 0, text.Length, lineEnd + 1)
                Else
                    Exit Do
                End If
            Loop
        End Sub
    End Class

End Namespace

Namespace Gameloop.Vdf.Linq

    Public MustInherit Class VToken
    End Class

    Public Class VProperty
        Inherits VToken

        Public Sub New(key As String, value As VToken)
            Me.Key = key
            Me.Value = value
        End Sub

        Public ReadOnly Property Key As String

        Public ReadOnly Property Value As VToken
    End Class

    Public Class VObject
        Inherits VToken

        Private ReadOnly Properties As New List(Of VProperty)

        Friend Sub Add(item As VProperty)
            Properties.Add(item)
        End Sub

        Public Function Children() As IEnumerable(Of VProperty)
            Return Properties
        End Function
    End Class

    Public Class VValue
        Inherits VToken

        Private ReadOnly Text As String

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        ''' <summary>The value as written in the file.</summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Namespace
