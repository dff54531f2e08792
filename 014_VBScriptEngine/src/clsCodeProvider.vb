' Subclasses CodeDomProvider with compiler and generator factory overrides that both return
' Nothing, so callers receive no working object from either.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Public Class clsCodeProvider
    Inherits CodeDomProvider

    Public Overrides Function CreateCompiler() As System.CodeDom.Compiler.ICodeCompiler
        Return Nothing
    End Function

    Public Overrides Function CreateGenerator() As System.CodeDom.Compiler.ICodeGenerator
        Return Nothing
    End Function
End Class
