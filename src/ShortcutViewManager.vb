' Prepares a ListView as a three-column details view (name, type, path) and moves its rows to and
' from an XML file through ShortcutManager. Each row stores the name in Text, the type in
' SubItems(1) and the path in SubItems(2). Its image index is 0 for type "folder" and 1 otherwise,
' which matches the order Initialize adds the two images. Initialize should run before the other
' methods, because Load and Save throw unless at least three columns exist, and AddOrUpdate reads
' SubItems(1) and SubItems(2).
Namespace BRALATO
''' <summary>
''' ショートカットビュー関連の機能
''' </summary>
Public Class ShortcutViewManager


    Public Shared Sub Initialize(iListView As ListView, iScaleFactor As Single)

        ' DPI に応じてスケーリング済みの ImageList を作る
        Dim shell32Icons As New ExtractIconEx("%SystemRoot%\System32\shell32.dll", 3)
        ' Both images are resized to 16 times the scale factor on each side; for example, a factor
        ' of 1.5 gives 24x24.
        Dim il As New ImageList
        With il
            .Images.Add(ImageToolkit.ResizeImageHighQuality(shell32Icons.LargeIcon.ToBitmap,
                                                            New Size(16 * iScaleFactor,
                                                                     16 * iScaleFactor),
                                                            Drawing2D.InterpolationMode.HighQualityBicubic))
            .Images.Add(ImageToolkit.ResizeImageHighQuality(My.Resources.Logo,
                                                            New Size(16 * iScaleFactor,
                                                                     16 * iScaleFactor),
                                                            Drawing2D.InterpolationMode.HighQualityBicubic))
            ' ImageSize must match the resized images, or the list would rescale them again.
            .ImageSize = New Size(16 * iScaleFactor, 16 * iScaleFactor)
        End With

        With iListView
            .View = View.Details
            ' すべての行の項目を選択表示する
            .FullRowSelect = True
            ' 罫線を表示する
            .GridLines = True
            ' 選択された項目を表示する
            .HideSelection = False
            ' ユーザーによる列の入れ替えを許可する
            .AllowColumnReorder = True
            ' 複数項目の選択を許可する
            .MultiSelect = True
            ' 列を追加する
            .Columns.Clear()
            .Columns.Add("名前", 200, HorizontalAlignment.Left)
            .Columns.Add("種類", 80, HorizontalAlignment.Left)
            .Columns.Add("パス", 300, HorizontalAlignment.Left)

            '列(ColumnHeader)にTagプロパティにインデックスidを指定
            For columnIndex As Integer = 0 To .Columns.Count - 1
                ' Tag keeps each column's creation index, which stays fixed when the user drags
                ' columns into a new display order.
                .Columns(columnIndex).Tag = columnIndex
            Next columnIndex
            .SmallImageList = il
            ' This later assignment overrides the earlier MultiSelect = True, so the view ends up
            ' single-select.
            .MultiSelect = False
        End With
    End Sub

    ''' <summary>
    ''' When iOriginalName is given, the row is found by it, which allows a rename. For example,
    ''' original "Docs" with name "Documents" renames that row. Only the first row with a matching
    ''' name is updated. If no row matches, a new row is appended.
    ''' </summary>
    Public Shared Sub AddOrUpdate(iListView As ListView, iName As String, iPath As String, iType As String, iOriginalName As String)
        '' 元名が指定されているなら、それで検索する。
        '' 元名が指定されていないなら、新名で検索する
        Dim targetitem As ListViewItem = Nothing
        If Not String.IsNullOrEmpty(iOriginalName) Then
            For Each lvi As ListViewItem In iListView.Items
                If lvi.Text = iOriginalName Then
                    targetitem = lvi
                    Exit For
                End If
            Next
        Else
            For Each lvi As ListViewItem In iListView.Items
                If lvi.Text = iName Then
                    targetitem = lvi
                    Exit For
                End If
            Next
        End If

        ' 項目が見つかった場合
        If targetitem IsNot Nothing Then
            targetitem.Text = iName
            targetitem.SubItems(1).Text = iType
            targetitem.SubItems(2).Text = iPath
            ' The image index is recomputed because the type may have changed between folder and
            ' other.
            targetitem.ImageIndex = If(iType = "folder", 0, 1)
        Else
            ' 追加
            Dim addtarget As New ListViewItem(iName)
            addtarget.SubItems.Add(iType)
            addtarget.SubItems.Add(iPath)
            addtarget.ImageIndex = If(iType = "folder", 0, 1)
            iListView.Items.Add(addtarget)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when no row is selected.
    ''' </summary>
    Public Shared Sub RemoveSelectedItem(iListView As ListView)
        If iListView.SelectedItems.Count > 0 Then
            For Each item As ListViewItem In iListView.SelectedItems
                iListView.Items.Remove(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' XML から ListView に読み込む
    ''' </summary>
    ''' <param name="iListView"></param>
    ''' <param name="iXmlPath"></param>
    Public Shared Sub Load(ByVal iListView As ListView, ByVal iXmlPath As String)
        If iListView.Columns.Count < 3 Then
            Throw New InvalidOperationException("ListViewに必要なカラムが不足しています。")
        End If

        ' LoadFromXml runs before Items.Clear, so if it throws, the view keeps its current rows. A
        ' missing file yields an empty list and clears the view.
        Dim manager As New ShortcutManager
        manager.LoadFromXml(iXmlPath)
        iListView.Items.Clear()

        For Each item In manager.Items
            Dim listItem As New ListViewItem(item.Name) ' カラム0
            listItem.SubItems.Add(item.Type)            ' カラム1
            listItem.SubItems.Add(item.Path)            ' カラム2
            ' Tag also holds the path, separately from the path column.
            listItem.Tag = item.Path
            listItem.ImageIndex = If(item.Type = "folder", 0, 1)
            iListView.Items.Add(listItem)
        Next

        With iListView
            If .Items.Count > 0 Then
                For columnIndex As Integer = 0 To .Columns.Count - 1
                    ' Width -2 asks the control to autosize each column. This is skipped when
                    ' there are no rows.
                    .Columns(columnIndex).Width = -2
                Next columnIndex
            End If
        End With

    End Sub


    ''' <summary>
    ''' ListView の内容を XML に保存する。
    ''' </summary>
    ''' <param name="iListView"></param>
    ''' <param name="iXmlPath"></param>
    Public Shared Sub Save(iListView As ListView, iXmlPath As String)
        ' カラム数が足りない場合の保護
        If iListView.Columns.Count < 3 Then
            Throw New InvalidOperationException("ListViewに必要なカラムが不足しています。")
        End If


        ' Rows are copied in view order from Text and the two subitems only. Tag and the image
        ' index are not saved.
        Dim manager As New ShortcutManager


        For Each item As ListViewItem In iListView.Items
            Dim name As String = item.Text                      ' カラム0
            Dim type As String = item.SubItems(1).Text          ' カラム1
            Dim path As String = item.SubItems(2).Text          ' カラム2
            manager.Items.Add(New ShortcutItem(name, type, path))
        Next

        ' SaveToXml writes the whole file; an empty view produces a file with only the root
        ' element.
        manager.SaveToXml(iXmlPath)


    End Sub

End Class
End Namespace
