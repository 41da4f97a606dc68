Namespace My.Resources
    ' The project's resources (My Project/Resources.resx). RootNamespace is empty, so the
    ' resource is embedded under the name "Resources.resources".
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>アプリのロゴ（ツリーやショートカット一覧の「ファイル」アイコン、About 画面）。</summary>
        Friend ReadOnly Property Logo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Logo"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
