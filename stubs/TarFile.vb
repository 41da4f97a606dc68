' A stand-in for System.Formats.Tar.TarFile, because that library comes with .NET 7 and later and no package serves it for net48; SharpZipLib reads the tar.
Imports System
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports ICSharpCode.SharpZipLib.Tar

Namespace System.Formats.Tar

    Public NotInheritable Class TarFile

        ' Extracts the (already decompressed) tar stream into an existing folder: folders and regular files.
        ' A file that exists stays and throws IOException unless overwriteFiles is True. The source stream stays open.
        Public Shared Function ExtractToDirectoryAsync(source As Stream, destinationDirectoryName As String, overwriteFiles As Boolean,
                                                       Optional cancellationToken As CancellationToken = Nothing) As Task
            Return Task.Run(Sub() Extract(source, destinationDirectoryName, overwriteFiles, cancellationToken), cancellationToken)
        End Function

        Private Shared Sub Extract(source As Stream, destination As String, overwrite As Boolean, token As CancellationToken)
            Dim root = Path.GetFullPath(destination).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Using tar As New TarInputStream(source, Encoding.UTF8) With {.IsStreamOwner = False}
                Dim entry = tar.GetNextEntry()
                While entry IsNot Nothing
                    token.ThrowIfCancellationRequested()
                    Dim target = Path.GetFullPath(Path.Combine(root, entry.Name))
                    If Not (target & Path.DirectorySeparatorChar).StartsWith(root, StringComparison.Ordinal) Then
                        Throw New IOException($"Extracting the tar entry '{entry.Name}' would put a file outside '{destination}'.")
                    End If
                    Dim kind = entry.TarHeader.TypeFlag
                    If entry.IsDirectory Then
                        Directory.CreateDirectory(target)
                    ElseIf kind = TarHeader.LF_NORMAL OrElse kind = TarHeader.LF_OLDNORM OrElse kind = TarHeader.LF_CONTIG Then
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        Using output As New FileStream(target, If(overwrite, FileMode.Create, FileMode.CreateNew))
                            tar.CopyEntryContents(output)
                        End Using
                    End If
                    entry = tar.GetNextEntry()
                End While
            End Using
        End Sub

    End Class

End Namespace
