' Stand-in for the COM helper NinjaTools.NinjaComTools. The code only creates it and keeps it in
' application state, so it is a plain class with nothing in it.
Namespace NinjaTools

    Public Class NinjaComTools
    End Class

End Namespace
