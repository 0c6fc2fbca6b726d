''' <summary>
''' Declares an empty class with no members.
''' </summary>
Friend Class ThugSystemDirector

End Class
