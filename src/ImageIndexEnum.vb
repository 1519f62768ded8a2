''' <summary>
''' Indices into frmMain.TraceImageList used for tree nodes (see its SetKeyName list).
''' </summary>
Public Enum ImageIndexEnum
    file_image = 13
End Enum
