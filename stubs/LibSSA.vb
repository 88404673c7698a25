' Stand-in for SAPStudio.LibSSA, the SSA/ASS script reader and writer: Style and Dialogue lines
' are split into their fields after the section's Format line, every other line is kept as read.
Imports System.IO
Imports System.Text

Namespace SAPStudio.LibSSA

    Public Module ScriptParser
        Public Function ParseFile(ByVal stream As Stream, ByVal encoding As Encoding) As SubStationAlphaFile
            Using reader As New StreamReader(stream, encoding)
                Return New SubStationAlphaFile(reader.ReadToEnd())
            End Using
        End Function
    End Module

    Public Class SubStationAlphaFile
        ''' <summary>
        ''' Plain strings and parsed lines, in file order.
        ''' </summary>
        Private ReadOnly _lines As New List(Of Object)
        Private ReadOnly _newLine As String

        Friend Sub New(ByVal text As String)
            _newLine = If(text.Contains(vbCrLf), vbCrLf, vbLf)
            Dim format() As String = {}
            For Each line In text.Split(New String() {_newLine}, StringSplitOptions.None)
                Dim colon As Integer = line.IndexOf(":"c)
                Dim value As String = line.Substring(colon + 1)
                Select Case If(colon < 0, "", line.Substring(0, colon))
                    Case "Format"
                        format = value.Split(","c).Select(Function(f) f.Trim().ToLowerInvariant()).ToArray()
                    Case "Style"
                        _lines.Add(New StyleScriptLine With {.Key = "Style", .Fields = value.Split(","c), .Index = Array.IndexOf(format, "fontname")})
                        Continue For
                    Case "Dialogue"
                        ' The last field, Text, keeps its commas.
                        _lines.Add(New DialogueScriptLine With {.Key = "Dialogue", .Fields = value.Split(","c, format.Length), .Index = format.Length - 1})
                        Continue For
                End Select
                _lines.Add(line)
            Next
        End Sub

        Public Function GetStyles() As IEnumerable(Of StyleScriptLine)
            Return _lines.OfType(Of StyleScriptLine)()
        End Function

        Public Function GetDialogues() As IEnumerable(Of DialogueScriptLine)
            Return _lines.OfType(Of DialogueScriptLine)()
        End Function

        Public Sub Save(ByVal fileName As String, ByVal encoding As Encoding)
            File.WriteAllText(fileName, String.Join(_newLine, _lines), encoding)
        End Sub
    End Class

    ''' <summary>
    ''' A "Key:" line whose fields are rebuilt as read, but for the one field it exposes.
    ''' </summary>
    Public MustInherit Class ScriptLine
        Friend Key As String
        Friend Fields() As String
        Friend Index As Integer

        Protected Property Field() As String
            Get
                Return Fields(Index)
            End Get
            Set(ByVal value As String)
                Fields(Index) = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return Key & ":" & String.Join(",", Fields)
        End Function
    End Class

    Public Class StyleScriptLine
        Inherits ScriptLine

        Public Property FontName() As String
            Get
                Return Field
            End Get
            Set(ByVal value As String)
                Field = value
            End Set
        End Property
    End Class

    Public Class DialogueScriptLine
        Inherits ScriptLine

        Public Property Text() As String
            Get
                Return Field
            End Get
            Set(ByVal value As String)
                Field = value
            End Set
        End Property
    End Class

End Namespace
