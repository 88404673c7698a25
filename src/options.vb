' Collects command-line settings for the font renamer on top of Mono.GetOptions. Each
' Option-attributed method is called per occurrence during ProcessArgs and fills a private
' dictionary or encoding field. Main then reads these fields through the read-only properties.
' Returning AbandonProgram after printing an error tells the library to give up. The KillOption
' overrides remove the library's built-in about, help2 and usage options.
Imports System.Text
Imports System.IO

Public Class Options
    Inherits Mono.GetOptions.Options
    Private ReadOnly _fontNames As New Dictionary(Of String, String)
    Private ReadOnly _files As New Dictionary(Of String, String)
    Private _inputEncoding, _outputEncoding As Encoding

    <Mono.GetOptions.KillOption()> _
    Public Overrides Function DoAbout() As Mono.GetOptions.WhatToDoNext
        Return MyBase.DoAbout
    End Function

    <Mono.GetOptions.KillOption()> _
    Public Overrides Function DoHelp2() As Mono.GetOptions.WhatToDoNext
        Return MyBase.DoHelp2
    End Function

    <Mono.GetOptions.KillOption()> _
    Public Overrides Function DoUsage() As Mono.GetOptions.WhatToDoNext
        Return MyBase.DoUsage
    End Function

    Public Sub New()
        MyBase.New(Nothing, Mono.GetOptions.OptionsParsingMode.Both, False, False, True)
    End Sub

    <Mono.GetOptions.Option("Specify old and new SSA/ASS {file}, separated with ""::""", ShortForm:="f"c, LongForm:="file", MaxOccurs:=0)> _
    Public Function AddFile(ByVal str As String) As Mono.GetOptions.WhatToDoNext
        Try
            ' Fewer than two parts makes parts(1) throw, reported as a format error; parts after
            ' the second are ignored. A missing input file is only a warning.
            Dim parts() As String = str.Split(New String() {"::"}, StringSplitOptions.None)
            Dim sOldName As String = parts(0)
            Dim sNewName As String = parts(1)
            If Not File.Exists(sOldName) Then
                Console.WriteLine("Warning: File ""{0}"" doesn't exist, skipping...", sOldName)
                Return Mono.GetOptions.WhatToDoNext.GoAhead
            End If
            ' A repeated input path makes Add throw, and the Catch reports that as a format error
            ' and abandons.
            _files.Add(sOldName, sNewName)
        Catch ex As Exception
            Console.WriteLine("Error: Wrong parameter format: {0}", str)
            Return Mono.GetOptions.WhatToDoNext.AbandonProgram
        End Try
        Return Mono.GetOptions.WhatToDoNext.GoAhead
    End Function

    <Mono.GetOptions.Option("Specify old and new {font name}(case insensitive), separated with ""->"". If omitted, it will be read from standard input", ShortForm:="r"c, LongForm:="replace", MaxOccurs:=0)> _
    Public Function AddFontNamePair(ByVal str As String) As Mono.GetOptions.WhatToDoNext
        Try
            Dim parts() As String
            Try
                ' A value is first tried as Base64 UTF-8 text, so a pair can be passed encoded. A
                ' value containing "->" is not valid Base64 and falls back to the raw string.
                parts = Encoding.UTF8.GetString(Convert.FromBase64String(str)) _
                    .Split(New String() {"->"}, StringSplitOptions.RemoveEmptyEntries)
            Catch ex As Exception
                parts = str.Split(New String() {"->"}, StringSplitOptions.RemoveEmptyEntries)
            End Try
            ' Both sides are trimmed, so "Old -> New" gives Old and New. Empty parts are dropped,
            ' so "Old->" has no second part and fails as a format error, as does a repeated old
            ' name. Keys are case-sensitive here, though Main matches them case-insensitively.
            _fontNames.Add(parts(0).Trim(), parts(1).Trim())
        Catch ex As Exception
            Console.WriteLine("Error: Wrong parameter format: {0}", str)
            Return Mono.GetOptions.WhatToDoNext.AbandonProgram
        End Try
        Return Mono.GetOptions.WhatToDoNext.GoAhead
    End Function

    ''' <summary>
    ''' Keyed by old font name with the new name as value; Main uses it for both style renaming and
    ''' dialogue replacers.
    ''' </summary>
    Public ReadOnly Property FontNames() As Dictionary(Of String, String)
        Get
            Return _fontNames
        End Get
    End Property

    ''' <summary>
    ''' Maps each existing input path to its output path.
    ''' </summary>
    Public ReadOnly Property Files() As Dictionary(Of String, String)
        Get
            Return _files
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until -ie is given, in which case Main detects the encoding per file.
    ''' </summary>
    Public ReadOnly Property InputEncoding() As Encoding
        Get
            Return _inputEncoding
        End Get
    End Property

    ''' <summary>
    ''' Nothing means each file is saved in its input encoding.
    ''' </summary>
    Public ReadOnly Property OutputEncoding() As Encoding
        Get
            Return _outputEncoding
        End Get
    End Property

    <Mono.GetOptions.Option("Specify input {encoding}. If omitted, it will be detected from file data", AlternateForm:="ie", LongForm:="inputencoding", MaxOccurs:=1)> _
    Public Function SetInputEncoding(ByVal name As String) As Mono.GetOptions.WhatToDoNext
        Try
            ' GetEncoding throws for an unknown name, which is reported and abandons. Code-page
            ' names resolve because Main registers the code-pages provider before parsing.
            _inputEncoding = Encoding.GetEncoding(name)
        Catch ex As Exception
            Console.WriteLine("Error: Invalid encoding name ""{0}""", name)
            Return Mono.GetOptions.WhatToDoNext.AbandonProgram
        End Try
        Return Mono.GetOptions.WhatToDoNext.GoAhead
    End Function

    <Mono.GetOptions.Option("Specify output {encoding}. If omitted, the program will use encoding of original file to save new files", AlternateForm:="oe", LongForm:="outputencoding", MaxOccurs:=1)> _
    Public Function SetOutputEncoding(ByVal name As String) As Mono.GetOptions.WhatToDoNext
        Try
            _outputEncoding = Encoding.GetEncoding(name)
        Catch ex As Exception
            Console.WriteLine("Error: Invalid encoding name ""{0}""", name)
            Return Mono.GetOptions.WhatToDoNext.AbandonProgram
        End Try
        Return Mono.GetOptions.WhatToDoNext.GoAhead
    End Function

End Class
