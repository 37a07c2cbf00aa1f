' Stand-in for the outside Trinet.Networking library, which no package registry serves: only
' ShareCollection.PathToUnc, written for this program. It reads the network mounts from
' /proc/mounts (sources such as //server/share) instead of Windows' mapped drives.

''' <summary>Network shares behind local paths.</summary>
Public Class ShareCollection

    Private Const MOUNTS_FILE As String = "/proc/mounts"

    ''' <summary>
    ''' \\server\share\rest for a path on a network mount, else the full path unchanged.
    ''' </summary>
    Public Shared Function PathToUnc(path As String) As String
        Dim fullPath As String = IO.Path.GetFullPath(path)
        Dim uncPath As String = fullPath
        Dim longestMountPoint As Integer = 0
        If IO.File.Exists(MOUNTS_FILE) Then
            For Each mount As String In IO.File.ReadAllLines(MOUNTS_FILE)
                ' source mount-point type options ...; a space in a name is written as \040.
                Dim fields As String() = Split(mount, " ")
                If fields.Length < 2 OrElse Not fields(0).StartsWith("//") Then Continue For
                Dim mountPoint As String = Replace(fields(1), "\040", " ").TrimEnd("/"c)
                If (fullPath = mountPoint OrElse fullPath.StartsWith(mountPoint & "/")) AndAlso mountPoint.Length >= longestMountPoint Then
                    longestMountPoint = mountPoint.Length
                    uncPath = Replace(Replace(fields(0), "\040", " ") & fullPath.Substring(mountPoint.Length), "/", "\")
                End If
            Next
        End If
        Return uncPath
    End Function
End Class
