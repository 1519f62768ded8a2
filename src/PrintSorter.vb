''' <summary>
''' Orders the batch print list (frmMain.MenuActionsAndMacroBend.vb), whose keys are file paths, by path, ignoring case.
''' </summary>
Public Class PrintSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' Paths that differ only in case are distinct files here, so they are told apart by case.
        Dim Result As Integer = String.Compare(CStr(x), CStr(y), StringComparison.OrdinalIgnoreCase)
        If Result = 0 Then Result = String.CompareOrdinal(CStr(x), CStr(y))
        Return Result
    End Function
End Class
