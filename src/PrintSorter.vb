''' <summary>
''' Orders the batch print list (frmMain.7.vb), whose keys are file paths, by path, ignoring case.
''' </summary>
Public Class PrintSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
