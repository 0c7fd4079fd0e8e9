' Sorts strings by handing each comparison to the Windows shell's logical comparison, which reads
' runs of digits as numbers.
Imports System
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

Public Class LogicalStringComparer
    Implements IComparer(Of String)

    ' See https://docs.microsoft.com/en-us/windows/win32/api/shlwapi/nf-shlwapi-strcmplogicalw

    <DllImport("shlwapi.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True)>
    Private Shared Function StrCmpLogicalW(ByVal x As String, ByVal y As String) As Integer
    End Function

    Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
        ' Because digit runs compare by value, "file2" sorts before "file10"; callers should rely
        ' only on the sign of the result.
        Return StrCmpLogicalW(x, y)
    End Function
End Class
