' Stand-in for Mono.GetOptions, Mono's old attribute-driven option parser, which no registry
' serves: the program's option methods are read by reflection and the parsing is handed on to
' the Mono.Options package.
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace Mono.GetOptions

    Public Enum WhatToDoNext
        AbandonProgram
        GoAhead
    End Enum

    Public Enum OptionsParsingMode
        Both = 3
    End Enum

    ''' <summary>
    ''' Marks a method as an option; a {word} in the description names its value.
    ''' MaxOccurs 0 lets it be given any number of times.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)> _
    Public Class OptionAttribute
        Inherits Attribute
        Public ReadOnly Description As String
        Public ShortForm As Char
        Public LongForm As String
        Public AlternateForm As String
        Public MaxOccurs As Integer = 1

        Public Sub New(ByVal description As String)
            Me.Description = description
        End Sub
    End Class

    ''' <summary>
    ''' On an override, removes the option that the overridden method declares.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)> _
    Public Class KillOptionAttribute
        Inherits Attribute
    End Class

    Public Class Options
        ''' <summary>
        ''' Short and alternate forms take one dash (or "/"), long forms two; Mono.Options accepts
        ''' all three for every name, and values are never split on commas.
        ''' </summary>
        Public Sub New(ByVal args As String(), ByVal parsingMode As OptionsParsingMode, ByVal breakSingleDashManyLettersIntoManyOptions As Boolean, ByVal endOptionProcessingWithDoubleDash As Boolean, ByVal dontSplitOnCommas As Boolean)
        End Sub

        Private Iterator Function OptionMethods() As IEnumerable(Of KeyValuePair(Of MethodInfo, OptionAttribute))
            For Each method In Me.GetType().GetMethods()
                If method.IsDefined(GetType(KillOptionAttribute), False) Then Continue For
                Dim opt = CType(Attribute.GetCustomAttribute(method, GetType(OptionAttribute)), OptionAttribute)
                If opt IsNot Nothing Then Yield New KeyValuePair(Of MethodInfo, OptionAttribute)(method, opt)
            Next
        End Function

        Private Shared Function Forms(ByVal opt As OptionAttribute) As String()
            Return New String() {If(opt.ShortForm = Nothing, Nothing, opt.ShortForm.ToString()), opt.AlternateForm, opt.LongForm} _
                .Where(Function(f) Not String.IsNullOrEmpty(f)).ToArray()
        End Function

        ''' <summary>
        ''' Calls each option's method in the order given; ends the program with exit code 1 when
        ''' one returns AbandonProgram, is given too often, or misses its value.
        ''' </summary>
        Public Sub ProcessArgs(ByVal args As String())
            Dim optionSet As New Mono.Options.OptionSet()
            For Each pair In OptionMethods()
                Dim method As MethodInfo = pair.Key
                Dim opt As OptionAttribute = pair.Value
                Dim takesValue As Boolean = method.GetParameters().Length > 0
                Dim count As Integer = 0
                optionSet.Add(String.Join("|", Forms(opt)) & If(takesValue, "=", ""), opt.Description,
                    Sub(value As String)
                        count += 1
                        If opt.MaxOccurs > 0 AndAlso count > opt.MaxOccurs Then
                            Console.WriteLine("Error: Option {0} can be given at most {1} time(s)", Forms(opt).Last(), opt.MaxOccurs)
                            Environment.Exit(1)
                        End If
                        If CType(method.Invoke(Me, If(takesValue, New Object() {value}, Nothing)), WhatToDoNext) = WhatToDoNext.AbandonProgram Then Environment.Exit(1)
                    End Sub)
            Next
            Try
                optionSet.Parse(args)
            Catch ex As Mono.Options.OptionException
                Console.WriteLine("Error: {0}", ex.Message)
                Environment.Exit(1)
            End Try
        End Sub

        Public Sub ShowBanner()
            Dim name As AssemblyName = Me.GetType().Assembly.GetName()
            Console.WriteLine("{0} {1}", name.Name, name.Version)
        End Sub

        <[Option]("Show this help list", ShortForm:="?"c, LongForm:="help")> _
        Public Function DoHelp() As WhatToDoNext
            ShowBanner()
            Console.WriteLine()
            DoUsage()
            Console.WriteLine("Options:")
            For Each pair In OptionMethods()
                Dim opt As OptionAttribute = pair.Value
                Dim valueName As Match = Regex.Match(opt.Description, "\{(.+?)\}")
                Dim names As String = String.Join(" ", Forms(opt).Select(Function(f) If(f = opt.LongForm, "--", "-") & f))
                If valueName.Success Then names &= ":" & valueName.Groups(1).Value
                Console.WriteLine("  {0,-36} {1}", names, opt.Description.Replace("{", "").Replace("}", ""))
            Next
            Return WhatToDoNext.AbandonProgram
        End Function

        <[Option]("Show the full help list", LongForm:="help2")> _
        Public Overridable Function DoHelp2() As WhatToDoNext
            Return DoHelp()
        End Function

        <[Option]("Show usage syntax", LongForm:="usage")> _
        Public Overridable Function DoUsage() As WhatToDoNext
            Console.WriteLine("Usage: {0} [options]", Me.GetType().Assembly.GetName().Name)
            Return WhatToDoNext.AbandonProgram
        End Function

        <[Option]("Display version and licensing information", LongForm:="about")> _
        Public Overridable Function DoAbout() As WhatToDoNext
            ShowBanner()
            Return WhatToDoNext.AbandonProgram
        End Function
    End Class

End Namespace
