''' <summary>
''' A plain dialog; every New TextWork constructs one and nothing else uses it.
''' </summary>
Public Class Form14
    Inherits Form

End Class
