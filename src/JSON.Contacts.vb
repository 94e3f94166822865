' Turns sparse sets of contact fields into UPDATE statements for the person and role contact
' tables, changing only the columns a caller supplies. Each update method builds a list of
' assignments that each start with a comma, strips the first separator, adds modifier and
' timestamp columns, and runs the statement through ExecSQLNonQuery, returning the affected row
' count. In both update methods a runtime error is not raised: the count becomes 0 and a message
' is appended to the caller's ByRef strError. A person update that includes DisplayName also
' passes the new name to the linked login through UpdateUser. The handler only reads session state
' and is not reused across requests.
Imports IGWebAppSecure.Main
Imports System.Web.Script.Serialization
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI
Imports System.Resources

Partial Public Class JSON
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    ''' <summary>
    ''' Each text argument has three states: Nothing leaves the column unchanged, an empty string
    ''' writes NULL, and any other text writes the quoted value. The birthday parts and LoginID are
    ''' written as given when IsNumeric accepts them and as NULL otherwise, so "abc" for BirthdayDD
    ''' clears that column.
    ''' </summary>
    Private Function _UpdatePersonContact(PersonID As Integer, Title As String, FirstName As String, MiddleName As String, LastName As String, Suffix As String, DisplayName As String, Sex As String, BirthdayDD As String, BirthdayMM As String, BirthdayYY As String, Remarks As String, LoginID As String, TemplateID As String, ByRef strError As String, Optional OtherName As String = Nothing, Optional EntityKey As String = Nothing, Optional EntityKeyType As String = Nothing) As Integer
        Dim intRows As Integer = 0
        ' Any runtime error from here on jumps to L0, so the method returns 0 and reports through
        ' strError instead of raising.
        On Error GoTo L0
        ' Every fragment begins with ", " so the pieces can be joined in any combination; with
        ' only Sex = "F" supplied, the whole string is ", Sex = " followed by the quoted value.
        Dim sSQL As String = "" & _
            IIf(Title Is Nothing, "", ", Title = " & IIf(Title = "", "NULL", SQLQuotes(Title, DBType.DBStringN))) & _
            IIf(FirstName Is Nothing, "", ", FirstName = " & IIf(FirstName = "", "NULL", SQLQuotes(FirstName, DBType.DBStringN))) & _
            IIf(MiddleName Is Nothing, "", ", MiddleName = " & IIf(MiddleName = "", "NULL", SQLQuotes(MiddleName, DBType.DBStringN))) & _
            IIf(LastName Is Nothing, "", ", LastName = " & IIf(LastName = "", "NULL", SQLQuotes(LastName, DBType.DBStringN))) & _
            IIf(Suffix Is Nothing, "", ", Suffix = " & IIf(Suffix = "", "NULL", SQLQuotes(Suffix, DBType.DBStringN))) & _
            IIf(DisplayName Is Nothing, "", ", DisplayName = " & IIf(DisplayName = "", "NULL", SQLQuotes(DisplayName, DBType.DBStringN))) & _
            IIf(OtherName Is Nothing, "", ", OtherName = " & IIf(OtherName = "", "NULL", SQLQuotes(OtherName, DBType.DBStringN))) & _
            IIf(EntityKey Is Nothing, "", ", EntityKey = " & IIf(EntityKey = "", "NULL", SQLQuotes(EntityKey, DBType.DBStringN))) & _
            IIf(EntityKeyType Is Nothing, "", ", EntityKeyType = " & IIf(EntityKeyType = "", "NULL", SQLQuotes(EntityKeyType, DBType.DBStringN))) & _
            IIf(Remarks Is Nothing, "", ", Remarks = " & IIf(Remarks = "", "NULL", SQLQuotes(Remarks, DBType.DBStringN))) & _
            IIf(Sex Is Nothing, "", ", Sex = " & IIf(Sex = "", "NULL", SQLQuotes(Sex, DBType.DBStringN))) & _
            IIf(BirthdayDD Is Nothing, "", ", BirthdayDD = " & IIf(IsNumeric(BirthdayDD), BirthdayDD, "NULL")) & _
            IIf(BirthdayMM Is Nothing, "", ", BirthdayMM = " & IIf(IsNumeric(BirthdayMM), BirthdayMM, "NULL")) & _
            IIf(BirthdayYY Is Nothing, "", ", BirthdayYY = " & IIf(IsNumeric(BirthdayYY), BirthdayYY, "NULL")) & _
            IIf(LoginID Is Nothing, "", ", LoginID = " & IIf(IsNumeric(LoginID), LoginID, "NULL"))
        ' A length above 2 means at least one fragment was added; with every field Nothing no
        ' statement runs and 0 is returned.
        If Len(sSQL) > 2 Then
            ' Mid from position 3 drops the leading ", " of the first fragment; ModifiedBy and
            ' ModifiedDate are set on every update that runs, whichever fields were given.
            sSQL = "UPDATE tblCtcPersons SET " & Mid(sSQL, 3) & ", ModifiedBy = " & GetCurrentLoginID() & ", ModifiedDate = GETDATE() WHERE PersonID = " & PersonID
            intRows = ExecSQLNonQuery(sSQL, 240, False, "")

            ' The login name is synchronised only when the row was actually updated and a display
            ' name was supplied, including an empty one.
            If intRows > 0 And (Not DisplayName Is Nothing) Then
                Dim intLoginID As Integer
                ' A numeric LoginID from this same call is used directly; otherwise the login is
                ' looked up from the person, so the sync still happens when LoginID was Nothing.
                If IsNumeric(LoginID) Then
                    intLoginID = NZInt(LoginID, 0)
                Else
                    intLoginID = GetLoginID(PersonID)
                End If
                ' A result of 0 or less means no login is found, and UpdateUser is skipped.
                If intLoginID > 0 Then
                    UpdateUser(CStr(intLoginID), DisplayName, Nothing, Nothing)
                End If
            End If
        End If
        ' This Return keeps the normal path from falling through into the error block below.
        Return intRows
' On error the row count is forced to 0 and the message is appended, not assigned, so strError
' collects messages across calls that share it.
L0:
        intRows = 0
        strError &= "Error updating records into tblCtcPersons."
        Return intRows
    End Function

    ''' <summary>
    ''' Uses the same three-state rule as the person update for every text field; InfoID is written
    ''' as NZInt of its value when numeric and as NULL otherwise.
    ''' </summary>
    Friend Function _UpdateRoleContact(RoleID As Integer, OrgType As String, Organisation As String, Designation As String, Department As String, Address As String, AddrP1 As String, AddrP2 As String, AddrP3 As String, AddrP4 As String, AddrP5 As String, City As String, State As String, Country As String, PostalCode As String, Tel1 As String, Tel2 As String, Fax As String, Mobile As String, Email1 As String, Email2 As String, Website1 As String, Website2 As String, InfoID As String, ByRef strError As String) As Integer
        Dim intRows As Integer
        On Error GoTo L0
        Dim sSQL As String = "" & _
            IIf(Organisation Is Nothing, "", ", Organisation = " & IIf(Organisation = "", "NULL", SQLQuotes(Organisation, DBType.DBStringN))) & _
            IIf(OrgType Is Nothing, "", ", OrgType = " & IIf(OrgType = "", "NULL", SQLQuotes(OrgType, DBType.DBStringN))) & _
            IIf(Designation Is Nothing, "", ", Designation = " & IIf(Designation = "", "NULL", SQLQuotes(Designation, DBType.DBStringN))) & _
            IIf(Department Is Nothing, "", ", Department = " & IIf(Department = "", "NULL", SQLQuotes(Department, DBType.DBStringN))) & _
            IIf(Address Is Nothing, "", ", Address = " & IIf(Address = "", "NULL", SQLQuotes(Address, DBType.DBStringN))) & _
            IIf(AddrP1 Is Nothing, "", ", AddrP1 = " & IIf(AddrP1 = "", "NULL", SQLQuotes(AddrP1, DBType.DBStringN))) & _
            IIf(AddrP2 Is Nothing, "", ", AddrP2 = " & IIf(AddrP2 = "", "NULL", SQLQuotes(AddrP2, DBType.DBStringN))) & _
            IIf(AddrP3 Is Nothing, "", ", AddrP3 = " & IIf(AddrP3 = "", "NULL", SQLQuotes(AddrP3, DBType.DBStringN))) & _
            IIf(AddrP4 Is Nothing, "", ", AddrP4 = " & IIf(AddrP4 = "", "NULL", SQLQuotes(AddrP4, DBType.DBStringN))) & _
            IIf(AddrP5 Is Nothing, "", ", AddrP5 = " & IIf(AddrP5 = "", "NULL", SQLQuotes(AddrP5, DBType.DBStringN))) & _
            IIf(City Is Nothing, "", ", City = " & IIf(City = "", "NULL", SQLQuotes(City, DBType.DBStringN))) & _
            IIf(State Is Nothing, "", ", State = " & IIf(State = "", "NULL", SQLQuotes(State, DBType.DBStringN))) & _
            IIf(Country Is Nothing, "", ", Country = " & IIf(Country = "", "NULL", SQLQuotes(Country, DBType.DBStringN))) & _
            IIf(PostalCode Is Nothing, "", ", PostalCode = " & IIf(PostalCode = "", "NULL", SQLQuotes(PostalCode, DBType.DBStringN))) & _
            IIf(Tel1 Is Nothing, "", ", Tel1 = " & IIf(Tel1 = "", "NULL", SQLQuotes(Tel1, DBType.DBStringN))) & _
            IIf(Tel2 Is Nothing, "", ", Tel2 = " & IIf(Tel2 = "", "NULL", SQLQuotes(Tel2, DBType.DBStringN))) & _
            IIf(Fax Is Nothing, "", ", Fax = " & IIf(Fax = "", "NULL", SQLQuotes(Fax, DBType.DBStringN))) & _
            IIf(Mobile Is Nothing, "", ", Mobile = " & IIf(Mobile = "", "NULL", SQLQuotes(Mobile, DBType.DBStringN))) & _
            IIf(Email1 Is Nothing, "", ", Email1 = " & IIf(Email1 = "", "NULL", SQLQuotes(Email1, DBType.DBStringN))) & _
            IIf(Email2 Is Nothing, "", ", Email2 = " & IIf(Email2 = "", "NULL", SQLQuotes(Email2, DBType.DBStringN))) & _
            IIf(Website1 Is Nothing, "", ", Website1 = " & IIf(Website1 = "", "NULL", SQLQuotes(Website1, DBType.DBStringN))) & _
            IIf(Website2 Is Nothing, "", ", Website2 = " & IIf(Website2 = "", "NULL", SQLQuotes(Website2, DBType.DBStringN))) & _
            IIf(InfoID Is Nothing, "", ", InfoID = " & IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL"))
        ' As in the person update, a length above 2 means at least one column was supplied.
        If Len(sSQL) > 2 Then
            sSQL = "UPDATE tblCtcRoles SET " & Mid(sSQL, 3) & ", ModifiedBy = " & GetCurrentLoginID() & ", ModifiedDate = GETDATE() WHERE RoleID = " & RoleID
            ' The row count from ExecSQLNonQuery is returned directly here, so intRows is only
            ' returned on the paths where no statement runs or an error occurred.
            Return ExecSQLNonQuery(sSQL, 240, False, "")
        End If
        ' Reached only when no field was supplied; intRows still holds its default of 0.
        Return intRows
L0:
        intRows = 0
        strError &= "Error updating records into tblCtcRoles."
        Return intRows
    End Function

    ''' <summary>
    ''' Lets callers give only the fields they want to change: omitted arguments stay Nothing and
    ''' leave their columns unchanged. OtherName, EntityKey and EntityKeyType are not passed on, so
    ''' those columns are never changed through this method.
    ''' </summary>
    Function UpdatePersonContact2(PersonID As Integer, Optional Title As String = Nothing, Optional FirstName As String = Nothing, Optional MiddleName As String = Nothing, Optional LastName As String = Nothing, Optional Suffix As String = Nothing, Optional DisplayName As String = Nothing, Optional Sex As String = Nothing, Optional BirthdayDD As String = Nothing, Optional BirthdayMM As String = Nothing, Optional BirthdayYY As String = Nothing, Optional Remarks As String = Nothing, Optional LoginID As String = Nothing, Optional TemplateID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer

        Return _UpdatePersonContact(PersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError)

    End Function

    ''' <summary>
    ''' Looks up the person that owns a role, passing 0 as NZInt's fallback when the query gives no
    ''' usable value.
    ''' </summary>
    Private Function _GetPersonID(RoleID As Integer, ByRef strError As String) As Integer
        Dim intPersonID As Integer = _
        NZInt(ExecSQLScalar("SELECT PersonID FROM tblCtcRoles WHERE RoleID = " & RoleID, 240, False, ""), 0)
        ' Any non-positive result counts as not found, and unlike the update messages this one
        ' ends with an HTML line break.
        If intPersonID <= 0 Then strError &= "Error retriving records from tblCtcRoles.<br>"
        Return intPersonID
    End Function

    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for each request instead of
    ''' reusing one.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
