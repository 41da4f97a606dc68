Namespace BRALATO
''' <summary>
''' One entry of the shortcut list. The view shows Type "folder" with the folder image and any other
''' value with the file image.
''' </summary>
Public Class ShortcutItem

    ''' <summary>
    ''' ショートカットの名前
    ''' </summary>
    ''' <returns></returns>
    Public Property Name As String

    ''' <summary>
    ''' ショートカットの種類
    ''' </summary>
    ''' <returns></returns>
    Public Property Type As String

    ''' <summary>
    ''' ショートカットのパス
    ''' </summary>
    ''' <returns></returns>
    Public Property Path As String

    Public Sub New(name As String, type As String, path As String)
        Me.Name = name
        Me.Type = type
        Me.Path = path
    End Sub

End Class
End Namespace
