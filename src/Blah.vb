''' <summary>
''' An empty public class with no members or behavior.
''' </summary>
Public Class Blah

End Class
