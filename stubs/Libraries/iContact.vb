' Stand-in for the iContact library: the person record of the signed-in login.
Namespace iContact

    Public Class iContact
        ''' <summary>PersonID of the signed-in login in tblCtcPersons, 0 when there is none.</summary>
        Public Shared Function GetCurrentPersonID() As Integer
            Dim id As Object = IGWebAppSecure.Main.Query("SELECT PersonID FROM tblCtcPersons WHERE LoginID = @p0", IGWebAppSecure.Main.GetCurrentLoginID())
            Return If(id Is Nothing OrElse IsDBNull(id), 0, CInt(id))
        End Function
    End Class

End Namespace
