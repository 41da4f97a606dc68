Imports System.Reflection
Imports System.Runtime.Versioning

Namespace BRALATO
''' <summary>
''' Only GetTargetFramework lives here, and it reads the attribute at run time rather than from a
''' constant.
''' </summary>
Friend Module AppHelper

    ''' <summary>
    ''' ビルド対象のフレームワーク名を返す。例: ".NETFramework,Version=v4.8" → ".NET Framework 4.8"
    ''' </summary>
    Public Function GetTargetFramework() As String
        ' GetEntryAssembly can return Nothing when there is no managed entry point, so the
        ' executing assembly stands in.
        Dim asm As Assembly = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
        Dim attr = asm.GetCustomAttribute(Of TargetFrameworkAttribute)()
        ' An assembly without the attribute gives an empty string, not an exception.
        If attr Is Nothing Then Return ""
        Dim fw As New FrameworkName(attr.FrameworkName)
        ' Identifiers other than .NETFramework pass through unchanged.
        Return fw.Identifier.Replace(".NETFramework", ".NET Framework") & " " & fw.Version.ToString()
    End Function

End Module
End Namespace
