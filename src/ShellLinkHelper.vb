' Creates, reads and edits Windows shortcut (.lnk) files through the shell link COM object. Each
' method makes a new CShellLink and reaches it through IShellLinkW for the link fields,
' IPersistFile to load or save the file, and IShellLinkDataList for the link flags.
' ShortcutOptions carries the values, and its empty strings mean "leave unset" or "leave
' unchanged". The Startup helpers build "<name>.lnk" inside the current user's Startup folder and
' then hand off to CreateShortcut, File.Exists or File.Delete.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace BRALATO
Public Class ShellLinkHelper

    ''' <summary>
    ''' Sequential Unicode layout that GetPath fills; cFileName is marshalled as a fixed
    ''' 260-character buffer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure WIN32_FIND_DATAW
        Public dwFileAttributes As UInteger
        Public ftCreationTime As Long
        Public ftLastAccessTime As Long
        Public ftLastWriteTime As Long
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Public cAlternateFileName As String
    End Structure

    <ComImport>
    <Guid("00021401-0000-0000-C000-000000000046")>
    Private Class CShellLink
    End Class

    ''' <summary>
    ''' With InterfaceIsIUnknown, calls map to vtable slots by declaration order, so these members
    ''' must stay in the native order.
    ''' </summary>
    <ComImport>
    <Guid("000214F9-0000-0000-C000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellLinkW
        Sub GetPath(<Out> pszFile As StringBuilder, cchMaxPath As Integer, ByRef pfd As WIN32_FIND_DATAW, fFlags As UInteger)
        ''' <summary>
        ''' GetIDList and SetIDList take no parameters here; they only hold their slots so the later
        ''' methods land on the right entries.
        ''' </summary>
        Sub GetIDList()
        Sub SetIDList()
        Sub GetDescription(<Out> pszName As StringBuilder, cchMaxName As Integer)
        Sub SetDescription(pszName As String)
        Sub GetWorkingDirectory(<Out> pszDir As StringBuilder, cchMaxPath As Integer)
        Sub SetWorkingDirectory(pszDir As String)
        Sub GetArguments(<Out> pszArgs As StringBuilder, cchMaxPath As Integer)
        Sub SetArguments(pszArgs As String)
        Sub GetHotkey(ByRef pwHotkey As Short)
        Sub SetHotkey(wHotkey As Short)
        Sub GetShowCmd(ByRef piShowCmd As Integer)
        Sub SetShowCmd(iShowCmd As Integer)
        Sub GetIconLocation(<Out> pszIconPath As StringBuilder, cchIconPath As Integer, ByRef piIcon As Integer)
        Sub SetIconLocation(pszIconPath As String, iIcon As Integer)
        Sub SetRelativePath(pszPathRel As String, dwReserved As UInteger)
        Sub Resolve(hwnd As IntPtr, fFlags As UInteger)
        Sub SetPath(pszFile As String)
    End Interface

    ''' <summary>
    ''' Only Load and Save are called; the other members keep the slot order.
    ''' </summary>
    <ComImport>
    <Guid("0000010B-0000-0000-C000-000000000046")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IPersistFile
        Sub GetClassID(ByRef pClassID As Guid)
        Sub IsDirty()
        Sub Load(pszFileName As String, dwMode As UInteger)
        Sub Save(pszFileName As String, fRemember As Boolean)
        Sub SaveCompleted(pszFileName As String)
        Sub GetCurFile(<Out> ByRef ppszFileName As String)
    End Interface

    ''' <summary>
    ''' Used only for GetFlags and SetFlags, to read and write the link's flag bits.
    ''' </summary>
    <ComImport>
    <Guid("45E2B4AE-B1C3-11D0-B92F-00A0C90312E1")>
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellLinkDataList
        Sub AddDataBlock(pDataBlock As IntPtr)
        Sub CopyDataBlock(dwSig As UInteger, ByRef ppDataBlock As IntPtr)
        Sub RemoveDataBlock(dwSig As UInteger)
        Sub GetFlags(ByRef pdwFlags As UInteger)
        Sub SetFlags(dwFlags As UInteger)
    End Interface

    ''' <summary>
    ''' Values are the Win32 show-window commands that SetShowCmd stores in the link.
    ''' </summary>
    Public Enum ShortcutWindowStyle
        Normal = &H1
        Maximized = &H3
        Minimized = &H7
    End Enum

    ''' <summary>
    ''' 8192 is bit 0x2000 of the link flags, the run-as flag.
    ''' </summary>
    Private Const SLDF_RUNAS_USER As UInteger = 8192

    Public Class ShortcutOptions
        Public Property TargetPath As String
        Public Property Arguments As String = ""
        Public Property WorkingDirectory As String = ""
        Public Property Description As String = ""
        Public Property IconPath As String = ""
        Public Property IconIndex As Integer = 0
        Public Property RunAsAdmin As Boolean = False
        Public Property WindowStyle As ShortcutWindowStyle = ShortcutWindowStyle.Normal
    End Class

    ''' <summary>
    ''' Read mode 0 opens the link read-only. Any failing HRESULT from Load or GetPath surfaces as
    ''' an exception, because the interface methods do not preserve signatures.
    ''' </summary>
    Public Shared Function GetShortcutTarget(ByVal lnkPath As String) As String
        Dim link As IShellLinkW = New CShellLink()
        CType(link, IPersistFile).Load(lnkPath, 0)

        Dim targetPath As New StringBuilder(260)
        Dim findData As New WIN32_FIND_DATAW()
        ' The buffer holds 260 characters. The result is whatever path GetPath wrote, and the find
        ' data is discarded.
        link.GetPath(targetPath, targetPath.Capacity, findData, 0)

        Return targetPath.ToString()
    End Function

    ''' <summary>
    ''' Builds a new link from options and saves it to lnkPath, replacing any existing file there.
    ''' </summary>
    Public Shared Sub CreateShortcut(lnkPath As String, options As ShortcutOptions)
        Dim link As IShellLinkW = New CShellLink()

        link.SetPath(options.TargetPath)
        If options.Arguments <> "" Then link.SetArguments(options.Arguments)
        If options.WorkingDirectory <> "" Then
            link.SetWorkingDirectory(options.WorkingDirectory)
        Else
            ' With no working directory given, the target's folder is used; for example,
            ' "C:\Tools\app.exe" gives "C:\Tools".
            link.SetWorkingDirectory(System.IO.Path.GetDirectoryName(options.TargetPath))
        End If
        If options.Description <> "" Then link.SetDescription(options.Description)
        ' Always written, so the default Normal applies when WindowStyle is not set.
        link.SetShowCmd(options.WindowStyle)
        If options.IconPath <> "" Then link.SetIconLocation(options.IconPath, options.IconIndex)

        Dim flags As UInteger
        ' Existing flags are read first so that only the run-as bit is added. When RunAsAdmin is
        ' False, the flags are not touched.
        If options.RunAsAdmin Then
            Dim dataList As IShellLinkDataList = link
            dataList.GetFlags(flags)
            flags = flags Or SLDF_RUNAS_USER
            dataList.SetFlags(flags)
        End If

        CType(link, IPersistFile).Save(lnkPath, True)
    End Sub

    ''' <summary>
    ''' Loads an existing link and overwrites only the fields whose strings are non-empty. A missing
    ''' file throws FileNotFoundException before any COM work.
    ''' </summary>
    Public Shared Sub UpdateShortcut(lnkPath As String, options As ShortcutOptions)
        If Not System.IO.File.Exists(lnkPath) Then
            Throw New System.IO.FileNotFoundException("ショートカットが見つかりません。", lnkPath)
        End If
        Dim link As IShellLinkW = New CShellLink()
        Dim persistFile As IPersistFile = CType(link, IPersistFile)
        persistFile.Load(lnkPath, 0)

        If options.TargetPath <> "" Then link.SetPath(options.TargetPath)
        If options.Arguments <> "" Then link.SetArguments(options.Arguments)
        If options.WorkingDirectory <> "" Then link.SetWorkingDirectory(options.WorkingDirectory)
        If options.Description <> "" Then link.SetDescription(options.Description)
        ' Unlike the string fields, the show command is always rewritten, so an options object
        ' left at Normal resets a maximized link.
        link.SetShowCmd(options.WindowStyle)
        If options.IconPath <> "" Then link.SetIconLocation(options.IconPath, options.IconIndex)

        Dim dataList As IShellLinkDataList = CType(link, IShellLinkDataList)
        Dim flags As UInteger
        ' The run-as bit is set or cleared to match RunAsAdmin, and the other bits are kept; for
        ' example, flags 0x2001 with RunAsAdmin False become 0x0001.
        dataList.GetFlags(flags)
        If options.RunAsAdmin Then
            flags = flags Or SLDF_RUNAS_USER
        Else
            flags = flags And Not SLDF_RUNAS_USER
        End If
        dataList.SetFlags(flags)

        persistFile.Save(lnkPath, True)
    End Sub

    Public Shared Function GetStartupFolderPath() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.Startup)
    End Function

    ''' <summary>
    ''' For example, shortcutName "MyApp" writes "&lt;Startup&gt;\MyApp.lnk", overwriting any link
    ''' of that name.
    ''' </summary>
    Public Shared Sub RegisterToStartup(shortcutName As String, options As ShortcutOptions)
        Dim fullPath As String = System.IO.Path.Combine(GetStartupFolderPath(), shortcutName & ".lnk")
        CreateShortcut(fullPath, options)
    End Sub

    ''' <summary>
    ''' Deleting is skipped when the file is absent, so calling this twice is harmless.
    ''' </summary>
    Public Shared Sub UnregisterFromStartup(shortcutName As String)
        Dim fullPath As String = System.IO.Path.Combine(GetStartupFolderPath(), shortcutName & ".lnk")
        If System.IO.File.Exists(fullPath) Then
            System.IO.File.Delete(fullPath)
        End If
    End Sub

    ''' <summary>
    ''' Checks only that the file exists; its target is not read.
    ''' </summary>
    Public Shared Function IsRegisteredInStartup(shortcutName As String) As Boolean
        Dim path As String = System.IO.Path.Combine(GetStartupFolderPath(), shortcutName & ".lnk")
        Return System.IO.File.Exists(path)
    End Function
End Class
End Namespace
