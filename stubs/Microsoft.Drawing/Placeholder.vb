Namespace Microsoft.Drawing
    Public Interface IImage
    End Interface
End Namespace
