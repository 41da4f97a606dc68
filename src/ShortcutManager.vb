Imports System.Xml

Namespace BRALATO
Public Class ShortcutManager

    ''' <summary>
    ''' XMLのバージョン
    ''' </summary>
    Public Const XmlVersion As String = "1.0"

    Public Property Items As New List(Of ShortcutItem)
    ''' <summary>
    ''' UTF8Encoding(True) writes a byte order mark at the start of the file.
    ''' </summary>
    Public Property XmlEncoding As Text.Encoding = New Text.UTF8Encoding(True)

    ''' <summary>
    ''' xmlを読み込む
    ''' </summary>
    ''' <param name="xmlPath"></param>
    Public Sub LoadFromXml(xmlPath As String)
        ' Cleared first, so a missing file or a wrong root leaves the list empty. A read or parse
        ' failure is passed to the caller.
        Items.Clear()
        If System.IO.File.Exists(xmlPath) Then
            ' Any exception ends loading and goes to the caller, which keeps the list it shows.
            Try
                Dim doc As New XmlDocument()
                doc.Load(xmlPath)

                Dim root As XmlElement = doc.DocumentElement

                ' ルート要素の名前とバージョン属性をチェック
                Dim xversion As String = doc.DocumentElement?.GetAttribute("version")
                ' Only a root named "Shortcuts" is accepted. The version attribute does not affect
                ' loading.
                If root Is Nothing OrElse root.Name <> "Shortcuts" Then Exit Sub

                ' Only direct child Item elements are read.
                For Each node As XmlNode In root.SelectNodes("Item")
                    Dim name = node.Attributes("name")?.Value
                    Dim type = node.Attributes("type")?.Value
                    Dim path = node.Attributes("path")?.Value

                    ' Entries without a name or path are dropped. Type may be Nothing.
                    If Not String.IsNullOrEmpty(name) AndAlso Not String.IsNullOrEmpty(path) Then
                        Items.Add(New ShortcutItem(name, type, path))
                    End If
                Next
            Catch ex As Exception
                ' エラーハンドリング（必要ならログを残す）
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' xmlを保存する
    ''' </summary>
    ''' <param name="xmlPath"></param>
    Public Sub SaveToXml(xmlPath As String)
        Dim doc As New XmlDocument()

        ' ルート要素（バージョンも記録）
        Dim root As XmlElement = doc.CreateElement("Shortcuts")
        root.SetAttribute("version", XmlVersion)
        doc.AppendChild(root)

        For Each item In Items
            Dim itemElement As XmlElement = doc.CreateElement("Item")
            itemElement.SetAttribute("name", item.Name)
            itemElement.SetAttribute("type", item.Type)
            itemElement.SetAttribute("path", item.Path)
            root.AppendChild(itemElement)
        Next

        Dim settings As New System.Xml.XmlWriterSettings()
        ' Newlines inside attribute values are written as character references, so a reload keeps
        ' them.
        settings.NewLineHandling = System.Xml.NewLineHandling.Replace
        settings.OmitXmlDeclaration = False
        settings.Encoding = XmlEncoding
        settings.Indent = True
        settings.IndentChars = "    "
        settings.NamespaceHandling = System.Xml.NamespaceHandling.OmitDuplicates
        settings.WriteEndDocumentOnClose = True

        ' Creates or overwrites the file. An empty Items still writes an empty Shortcuts root.
        Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(xmlPath, settings)
            doc.Save(writer)
        End Using

    End Sub

End Class
End Namespace
