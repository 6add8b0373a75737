Namespace Microsoft.WindowsMobile.Gestures
    Public Enum GestureKind
        None
    End Enum
End Namespace
