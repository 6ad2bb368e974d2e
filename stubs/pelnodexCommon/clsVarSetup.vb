' Stand-in for the EMR's user record type, pelnodexVarSetup.clsVarSetup.userRecord.
' dranoNor hands it on and reads none of its members.
Namespace pelnodexVarSetup
    Public Class clsVarSetup
        Public Class userRecord
        End Class
    End Class
End Namespace
