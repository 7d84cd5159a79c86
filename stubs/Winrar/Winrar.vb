' Stand-in for the maker's WinRAR wrapper (JALRINIX.Uni.Winrar). WinRAR can't be had here, so
' the folder is packed for real with the framework's zip format, under the name the caller gives.
Imports System.IO
Imports System.IO.Compression
Public Class Winrar
    ''' <summary>
    ''' True when the framework's zip packer can be loaded on this host.
    ''' </summary>
    Public Shared Function Exists() As Boolean
        Return Type.GetType("System.IO.Compression.ZipFile, System.IO.Compression.FileSystem, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089") IsNot Nothing
    End Function
    ''' <summary>
    ''' Packs path\folder into path\rarName, replacing an archive already there. A zip archive
    ''' holds no password, and there is no packer window to hide.
    ''' </summary>
    Public Shared Sub CompressRAR(ByVal folder As String, ByVal path As String, ByVal rarName As String, ByVal password As String, Optional ByVal hideWindow As Boolean = False)
        Dim target As String = IO.Path.Combine(path, rarName)
        If File.Exists(target) Then File.Delete(target)
        ZipFile.CreateFromDirectory(IO.Path.Combine(path, folder), target, CompressionLevel.Optimal, True)
    End Sub
End Class
