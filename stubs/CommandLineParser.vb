' Stand-in for the scheduler maker's command-line parser library, which no registry serves.
' It fills the fields of an options object that carry the argument attributes below, with only
' the members that the job host calls.
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.ArcanaDevelopment.CommandLineParser

    <AttributeUsage(AttributeTargets.Field)>
    Public MustInherit Class CommandLineArgumentAttribute
        Inherits Attribute

        Public ReadOnly Name As String
        Public ReadOnly Required As Boolean
        Public ReadOnly Description As String

        Protected Sub New(name As String, required As Boolean, description As String)
            Me.Name = name
            Me.Required = required
            Me.Description = description
        End Sub
    End Class

    Public Class CommandLineStringArgumentAttribute
        Inherits CommandLineArgumentAttribute

        Public Sub New(name As String, required As Boolean)
            MyBase.New(name, required, "")
        End Sub
    End Class

    Public Class CommandLineBooleanArgumentAttribute
        Inherits CommandLineArgumentAttribute

        Public Sub New(name As String, required As Boolean, description As String)
            MyBase.New(name, required, description)
        End Sub
    End Class

    ''' <summary>A field marked with False is left out of the usage help.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class CommandLineUsageSummaryAttribute
        Inherits Attribute

        Public ReadOnly Include As Boolean

        Public Sub New(include As Boolean)
            Me.Include = include
        End Sub
    End Class

    Public Class ParserMessage
        Private ReadOnly text As String

        Public Sub New(text As String)
            Me.text = text
        End Sub

        Public Overrides Function ToString() As String
            Return text
        End Function
    End Class

    Public Class CommandLineParser

        Private Class Switch
            Public Target As Object
            Public Field As FieldInfo
            Public Argument As CommandLineArgumentAttribute
        End Class

        Private ReadOnly args() As String
        Private ReadOnly switches As New List(Of Switch)

        Public Property CaseSensitiveFlags As Boolean = True
        Public Property AllowMultiCharacterFlags As Boolean = False
        Public Property AllowUnflaggedArguments As Boolean = True
        Public Property RequireStarterCharacter As Boolean = False
        Public Property HelpTokenPattern As String = ""
        Public Property SpecialProcessingPerformed As Boolean = False
        Public ReadOnly Property Messages As New List(Of ParserMessage)

        Public Sub New(args() As String)
            Me.args = args
        End Sub

        Public Sub ExtractArgumentsFromClass(target As Object)
            For Each field As FieldInfo In target.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim argument As CommandLineArgumentAttribute = field.GetCustomAttribute(Of CommandLineArgumentAttribute)()
                If argument IsNot Nothing Then switches.Add(New Switch With {.Target = target, .Field = field, .Argument = argument})
            Next
        End Sub

        ''' <summary>
        ''' Writes each switch given into its field; returns False when any message was recorded
        ''' or when a help token stopped the parse.
        ''' </summary>
        Public Function Parse() As Boolean
            Dim given As New List(Of Switch)
            Dim flag As New Regex("^" & If(RequireStarterCharacter, "[/-]", "[/-]?") & If(AllowMultiCharacterFlags, "([^=:]+)", "([^=:])") & "(?:[=:](.*))?$", RegexOptions.Singleline)

            For Each arg As String In args
                If HelpTokenPattern.Length > 0 AndAlso Regex.IsMatch(arg, "^(?:" & HelpTokenPattern & ")$", RegexOptions.IgnoreCase) Then
                    SpecialProcessingPerformed = True
                    Return False
                End If
                Dim match As Match = flag.Match(arg)
                If Not match.Success Then
                    If Not AllowUnflaggedArguments Then Messages.Add(New ParserMessage("Unflagged argument not allowed: " & arg))
                    Continue For
                End If
                Dim name As String = match.Groups(1).Value
                Dim found As Switch = switches.Find(Function(s) String.Compare(s.Argument.Name, name, Not CaseSensitiveFlags) = 0)
                If found Is Nothing Then
                    Messages.Add(New ParserMessage("Unknown switch: " & arg))
                ElseIf TypeOf found.Argument Is CommandLineBooleanArgumentAttribute Then
                    Dim value As Boolean = True
                    If match.Groups(2).Success AndAlso Not Boolean.TryParse(match.Groups(2).Value, value) Then
                        Messages.Add(New ParserMessage("Invalid Boolean value for " & name & ": " & match.Groups(2).Value))
                    Else
                        found.Field.SetValue(found.Target, value)
                        given.Add(found)
                    End If
                ElseIf Not match.Groups(2).Success Then
                    Messages.Add(New ParserMessage("Missing value for " & name))
                Else
                    found.Field.SetValue(found.Target, match.Groups(2).Value)
                    given.Add(found)
                End If
            Next

            For Each s As Switch In switches
                If s.Argument.Required AndAlso Not given.Contains(s) Then Messages.Add(New ParserMessage("Required switch not specified: /" & s.Argument.Name))
            Next
            Return Messages.Count = 0
        End Function

        ''' <summary>One line a switch: name, value form, whether required, description.</summary>
        Public Function GetUsageHelp() As String
            Dim help As New StringBuilder
            For Each s As Switch In switches
                Dim summary As CommandLineUsageSummaryAttribute = s.Field.GetCustomAttribute(Of CommandLineUsageSummaryAttribute)()
                If summary IsNot Nothing AndAlso Not summary.Include Then Continue For
                Dim form As String = If(TypeOf s.Argument Is CommandLineBooleanArgumentAttribute, "[=true|false]", "=<value>")
                help.AppendLine(String.Format("/{0}{1}  ({2}) {3}", s.Argument.Name, form, If(s.Argument.Required, "required", "optional"), s.Argument.Description).TrimEnd())
            Next
            Return help.ToString()
        End Function

    End Class

End Namespace
