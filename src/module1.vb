' Renames fonts in SubStationAlpha subtitle files. Each old->new pair from Options renames
' matching style fonts and the \fn override tags inside dialogue text. Main checks the parsed
' arguments and can fall back to reading pairs from standard input. It builds one
' DialogueFNReplacer per pair, then for each file it reads the bytes, picks an encoding, parses,
' edits styles and dialogues, and saves to the paired output path.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports SAPStudio.LibSSA
Imports SAPStudio.Utils

Module Module1

    Private Class DialogueFNReplacer
        ''' <summary>
        ''' Puts a backslash before each regex metacharacter so the old font name is matched
        ''' literally, e.g. "A.B" becomes "A\.B".
        ''' </summary>
        Private Shared _specialCharReplacer As New Regex("([\.\\\$\^\{\[\(\|\)\*\+\?\]])", RegexOptions.Singleline)
        Private _oldFontName As String
        Private _finder As Regex
        Private _replacement As String

        Public Property OldFontName() As String
            Get
                Return _oldFontName
            End Get
            Set(ByVal value As String)
                _oldFontName = value
            End Set
        End Property

        Public Property NewFontName() As String
            Get
                Return _replacement.Replace("$$", "$")
            End Get
            Set(ByVal value As String)
                ' Regex.Replace treats $ as a substitution marker, so doubling it keeps a $ in the
                ' new name literal; the getter reverses this.
                _replacement = value.Replace("$", "$$")
            End Set
        End Property

        Public Sub DoReplace(ByVal line As DialogueScriptLine)
            ' This case-insensitive prefilter means the regex is only built, and only run, for
            ' lines that contain the old name somewhere.
            If line.Text.IndexOf(OldFontName, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                If _finder Is Nothing Then InitFinder()
                line.Text = _finder.Replace(line.Text, _replacement)
            End If
        End Sub

        Private Sub InitFinder()
            ' Matches the name only as the whole value of an \fn tag inside a {...} block. With
            ' old name Arial, "{\fnarial\b1}Hi" becomes "{\fnNew\b1}Hi", but "{\fnArial Black}" is
            ' untouched because a space follows.
            _finder = New Regex("(?<=\{[^\}]*\\fn)(?i:" + _
                                _specialCharReplacer.Replace(OldFontName, "\$1") + _
                                ")(?=(\}|\\[^\{]*\}))", RegexOptions.Compiled Or RegexOptions.ExplicitCapture Or RegexOptions.Singleline)
        End Sub

        Public Sub New(ByVal OldFontName As String, ByVal NewFontName As String)
            Me.OldFontName = OldFontName
            Me.NewFontName = NewFontName
        End Sub
    End Class

    Function Main(ByVal args As String()) As Integer
        Dim encodingFromInput As Encoding
        Dim objOptions As New Options
        ' Makes code-page encodings available to Encoding.GetEncoding, which the encoding options
        ' call.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        objOptions.ProcessArgs(args)
        If args.Length = 0 Then
            objOptions.DoHelp()
            Return 1
        End If

        If objOptions.FontNames.Count = 0 Then
            Dim strStdIn As String = Console.In.ReadToEnd()
            Dim lines() As String = strStdIn.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If lines.Length > 0 Then
                ' Standard input is used only when its first non-empty line is this marker. Each
                ' later non-blank line is parsed like an -r value, and a bad line's result is not
                ' checked here.
                If lines(0) = "###RDMN" Then
                    For i As Integer = 1 To lines.Length - 1
                        If Not String.IsNullOrEmpty(lines(i).Trim()) Then objOptions.AddFontNamePair(lines(i))
                    Next
                End If
            End If
            If objOptions.FontNames.Count = 0 Then
                Console.WriteLine("Error: No font name specified.")
                Return 1
            End If
        End If

        If objOptions.Files.Count = 0 Then
            Console.WriteLine("Error: No file specified.")
            Return 1
        End If

        objOptions.ShowBanner()
        Console.WriteLine()

        Console.WriteLine("Fonts to replace:")
        Dim lstFNReplacer As New List(Of Action(Of DialogueScriptLine))
        For Each pair In objOptions.FontNames
            Console.WriteLine("{0} -> {1}", pair.Key, pair.Value)
            Dim funcReplacer As New DialogueFNReplacer(pair.Key, pair.Value)
            lstFNReplacer.Add(AddressOf funcReplacer.DoReplace)
        Next

        Console.WriteLine()
        For Each filePair In objOptions.Files
            Console.Write("Processing ""{0}""...", filePair.Key)
            Dim objData() As Byte = File.ReadAllBytes(filePair.Key)

            encodingFromInput = objOptions.InputEncoding
            If encodingFromInput Is Nothing Then encodingFromInput = Utils.DetectEncoding(objData)

            Dim objSSA As SubStationAlphaFile = ScriptParser.ParseFile(New MemoryStream(objData), encodingFromInput)

            Dim strFontName As String
            For Each objStyle In objSSA.GetStyles()
                strFontName = objStyle.FontName.ToLower()
                For Each pair In objOptions.FontNames
                    ' Style fonts match case-insensitively and the first matching pair wins, so a
                    ' style is renamed at most once.
                    If strFontName = pair.Key.ToLower Then
                        objStyle.FontName = pair.Value
                        Exit For
                    End If
                Next
            Next
            For Each objDialogue In objSSA.GetDialogues
                ' Each replacer sees the previous one's output, so if A->B runs before B->C, an
                ' \fnA tag ends as \fnC.
                For Each objAction In lstFNReplacer
                    objAction.Invoke(objDialogue)
                Next
            Next

            ' Without an output encoding the file is saved in the one it was read with, whether
            ' given or detected.
            objSSA.Save(filePair.Value, If(objOptions.OutputEncoding Is Nothing, encodingFromInput, objOptions.OutputEncoding))
            Console.WriteLine("Done")
        Next

        Console.WriteLine()
        Console.WriteLine("All Done")
        Console.WriteLine()

        Return 0
    End Function

End Module
