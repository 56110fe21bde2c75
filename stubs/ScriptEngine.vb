' Stand-in for the scheduler's script engine, which no registry serves. It compiles a script
' through the CodeDom provider of its language (on Mono, C# compiles with mcs from mono-devel) and
' runs the compiled script's public Shared (static) parameterless Main.
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports IScript = ArcanaDevelopment.adTempus.Client.IScript
Imports IJobSupport = ArcanaDevelopment.adTempus.Client.IJobSupport
Imports ArcanaDevelopment.ErrorHandling

Namespace Global.ArcanaDevelopment.adTempus.ScriptEngine

    Public Class ScriptEngine

        Private ReadOnly provider As CodeDomProvider
        Private source As String = ""
        Private compiled As Assembly

        Public Property AllowUserInterface As Boolean
        Public Property ScriptResult As Object = ""

        Private Sub New(provider As CodeDomProvider)
            Me.provider = provider
        End Sub

        ''' <summary>
        ''' language is a CodeDom language name such as "CSharp"; an unknown one throws. The
        ''' session is not handed to the script by this stand-in.
        ''' </summary>
        Public Shared Function CreateScriptEngine(language As String, support As IJobSupport) As ScriptEngine
            Return New ScriptEngine(CodeDomProvider.CreateProvider(language))
        End Function

        Public Function LoadFromXML(element As XmlElement) As Boolean
            Return Load(element.InnerText)
        End Function

        Public Function LoadFromFile(fileName As String) As Boolean
            Return Load(File.ReadAllText(fileName))
        End Function

        Public Function LoadFromScript(script As IScript) As Boolean
            Return Load(script.ScriptText)
        End Function

        Private Function Load(text As String) As Boolean
            source = text
            Return source.Trim().Length > 0
        End Function

        ''' <summary>Each compiler error or warning becomes a Message with its line.</summary>
        Public Function Compile() As ResultSet
            Dim parameters As New CompilerParameters With {.GenerateInMemory = True}
            parameters.ReferencedAssemblies.Add("System.dll")
            Dim output As CompilerResults = provider.CompileAssemblyFromSource(parameters, source)
            Dim results As New ResultSet
            For Each e As CompilerError In output.Errors
                results.Add(New Message(If(e.IsWarning, MessageTypeEnum.mtWarning, MessageTypeEnum.mtError), String.Format("Line {0}: {1}", e.Line, e.ErrorText)))
            Next
            If Not output.Errors.HasErrors Then compiled = output.CompiledAssembly
            Return results
        End Function

        ''' <summary>An exception that the script throws becomes an mtError message.</summary>
        Public Function Execute() As ResultSet
            Dim results As New ResultSet
            Dim entry As MethodInfo = compiled.GetTypes().Select(Function(t) t.GetMethod("Main", BindingFlags.Public Or BindingFlags.Static, Nothing, Type.EmptyTypes, Nothing)).First(Function(m) m IsNot Nothing)
            Try
                ScriptResult = If(entry.Invoke(Nothing, Nothing), "")
            Catch ex As TargetInvocationException
                results.Add(New Message(MessageTypeEnum.mtError, ex.InnerException.Message))
            End Try
            Return results
        End Function

    End Class

End Namespace
