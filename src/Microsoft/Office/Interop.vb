' Declares an empty class that holds no state or behavior.
Namespace Microsoft.Office

    ''' <summary>
    ''' Friend access limits its use to code in the same assembly.
    ''' </summary>
    Friend Class Interop
    End Class

End Namespace
