' Declares an empty class with no members; it inherits only from Object.
Imports Lorvinix.ProtocolParse
Public Class ProtocolEventArgs
End Class
