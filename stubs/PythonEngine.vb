' Stand-in for the old IronPython hosting class PythonEngine, which no package registry serves.
' It keeps the members that GenerateCode calls and hands each on to the IronPython 3.4.2 engine.
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting

Namespace Global.IronPython.Hosting

    Public Class PythonEngine
        Private ReadOnly _engine As ScriptEngine = Python.CreateEngine()
        Private ReadOnly _scope As ScriptScope

        Public Sub New()
            ' The library's own folder is searched too, so a module shipped beside it is found.
            Dim paths As ICollection(Of String) = _engine.GetSearchPaths()
            paths.Add(IO.Path.GetDirectoryName(GetType(PythonEngine).Assembly.Location))
            _engine.SetSearchPaths(paths)
            _scope = _engine.CreateScope()
        End Sub

        Public Sub Import(ByVal moduleName As String)
            _engine.Execute("import " & moduleName, _scope)
        End Sub

        Public Sub Execute(ByVal code As String)
            _engine.Execute(code, _scope)
        End Sub

        Public Function Evaluate(ByVal expression As String) As Object
            Return _engine.CreateScriptSourceFromString(expression, SourceCodeKind.Expression).Execute(_scope)
        End Function

        ' Reading a name that is not a global throws.
        Public Property Globals(ByVal name As String) As Object
            Get
                Return _scope.GetVariable(name)
            End Get
            Set(ByVal value As Object)
                _scope.SetVariable(name, value)
            End Set
        End Property
    End Class

End Namespace
