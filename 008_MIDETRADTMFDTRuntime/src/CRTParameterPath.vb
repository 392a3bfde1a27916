Imports System

''' <summary>
''' Helper class to handle Unix-like structured parameter paths
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTParameterPath
    Public Const DIRECTORY_SEPARATOR As Char = "/"c

    ''' <summary>
    ''' Added a leading separator to the path
    ''' </summary>
    Public Shared Sub SupplyLeadingSeparator(ByRef aPath As String)
        If aPath.Length = 0 OrElse aPath(0) <> DIRECTORY_SEPARATOR Then
            aPath = aPath.Insert(0, System.Convert.ToString(DIRECTORY_SEPARATOR))
        End If
    End Sub

    ''' <summary>
    ''' Added a trailing separator to the path
    ''' </summary>
    Public Shared Sub SupplyTrailingSeparator(ByRef aPath As String)
        If aPath.Length = 0 OrElse aPath(aPath.Length - 1) <> DIRECTORY_SEPARATOR Then
            aPath = aPath & System.Convert.ToString(DIRECTORY_SEPARATOR)
        End If
    End Sub

    ''' <summary>
    ''' Remove if there is one the trailing separtor
    ''' </summary>
    Public Shared Sub RemoveTrailingSeparator(ByRef aPath As String)

        If aPath.Length > 1 AndAlso aPath(aPath.Length - 1) = DIRECTORY_SEPARATOR Then

            aPath = aPath.Remove(aPath.Length - 1, 1)

        End If

    End Sub

    Public Shared Function CombinePaths(aPath1 As String, aPath2 As String) As String

        SupplyTrailingSeparator(aPath1)

        If aPath2.Length > 0 AndAlso aPath2(0) = DIRECTORY_SEPARATOR Then

            CombinePaths = aPath1 & aPath2.Substring(1)

        Else

            CombinePaths = aPath1 & aPath2

        End If

    End Function

    ''' <summary>
    ''' GetParentDirectory returns the full name of the parent directory of a directory.
    ''' </summary>
    ''' <param name="aFullName">illegal value - "/"
    ''' legal values - ../../../lastDirName
    ''' the value ends with lastDirName
    ''' lastDirName is always directory</param>
    ''' <returns>illegal value - "/"
    ''' legal values - ../../ or "/" - if the directory has no parent, ../../../lastDirName/
    ''' the value ends with "/"
    ''' lastDirName is always directory</returns>
    Public Shared Function GetParentDirectory(aFullName As String) As String
        If aFullName.Length > 1 Then
            Dim vInd As Integer = aFullName.LastIndexOf(DIRECTORY_SEPARATOR, aFullName.Length - 2)
            If vInd >= 0 Then
                aFullName = aFullName.Substring(0, vInd + 1)
                SupplyLeadingSeparator(aFullName)
                GetParentDirectory = aFullName
            Else
                GetParentDirectory = DIRECTORY_SEPARATOR
            End If
        Else
            GetParentDirectory = DIRECTORY_SEPARATOR
        End If
    End Function

End Class
