' Declares an empty class with no members inside the global Extensions namespace.
Imports garleDor
Namespace Global.Extensions
Friend Class FC
End Class
End Namespace
