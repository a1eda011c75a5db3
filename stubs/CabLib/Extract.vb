' Stand-in for the CAB extraction library's Extract class: only its constructor, the one member this program calls.
Public Class Extract
End Class
