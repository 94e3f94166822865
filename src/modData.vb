Imports System.Data
Imports System.Data.SqlClient
Imports iFileManager.SharedMain
Imports iFileManager.modLogging
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Builds and runs SQL Server statements for ASP.NET Web Forms pages whose controls carry custom
''' attributes (sel_sql, sel_tryval, sel_fld, sel_grp, upd_fld, upd_grp, upd_dbtype, upd_ifempty),
''' and provides ADO.NET execution wrappers and null-to-default conversion helpers. Page code first
''' fills list controls from their sel_sql queries and then re-selects their sel_tryval values.
''' Reads gather the bracketed sel_fld names of one group into a SELECT. Writes walk the control
''' tree for one upd_grp and turn each control's value into a literal through SQLQuotes, according
''' to its DBType. Statement text is assembled by concatenation, and field names taken from control
''' attributes pass through CheckSanitizeField. Each Exec wrapper opens its own connection per call,
''' reports failure as -1 or Nothing with a message in SQLErrMsg, and logs through ModuleLog unless
''' DoNotLogError is set.
''' </summary>
Module modData

    ''' <summary>
    ''' Read once from the connection-strings section when the module is first used; every wrapper
    ''' without a Svc, WF or Custom suffix runs against this connection.
    ''' </summary>
    Friend ConnStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString

#Region "Database Procedure Declarations"
    ' =====================================================================================================================================================================
    '  Database Section
    ' =====================================================================================================================================================================

    Friend Enum DBType As Integer
        ''' <summary>
        ''' SQLQuotes writes DBString values as plain '...' literals and DBStringN values with the N
        ''' prefix for Unicode text; DBStringN is also the fallback type for unknown upd_dbtype text
        ''' and the default of the helper parameters.
        ''' </summary>
        DBString = 1
        DBStringN = 2
        DBDate = 3
        DBDateTime = 4
        DBShortDateTime = 5
        DBNumeric = 6
        ''' <summary>
        ''' DBFunction values are written verbatim without quotes, so an expression such as
        ''' GETDATE() reaches the statement as code rather than as text.
        ''' </summary>
        DBFunction = 7
        ''' <summary>
        ''' DBBit maps yes/no style text to 1, 0 or NULL, and DBGuid quotes a Guid in its hyphenated
        ''' "D" form.
        ''' </summary>
        DBBit = 8
        DBGuid = 9
    End Enum

#End Region

#Region "Quick Populate Procedure Declarations"
    ' =====================================================================================================================================================================
    '  Quick Populate subroutines
    '  ASPX Control Attributes:
    '   Any List Ctrls: sel_sql 
    '      => ex: "SELECT value,description FROM utl_lookup WHERE key='BLDG' ORDER BY description"
    ' =====================================================================================================================================================================

    ' Server-side routine that will try to populate the list controls that have "sel_sql" attribute within its control cluster.
    ' Viewstate only stores the selected value, so the lists need to be repopulated for the items to show up again.
    '
    '  Usage: call from Page_Load when the page is first loaded:
    '     PG_PopulateListItems(Page.Controls)   populates the list controls
    '     PG_TryAssignListItems(Page.Controls)  assigns the values of the selected list items

    ' Populate a list server-side
    '  EACH: <asp:DropDownList ID="ddl_bldgno" runat="server" 
    '                          sel_fld="invc_at_bldgno_nu" sel_tryval=""
    '                          sel_grp="header" upd_fld="invc_at_bldgno_nu" upd_dbtype="DBstr" upd_ifempty="null" upd_grp="header" 
    '                          sel_sql="SELECT value,description FROM utl_lookup WHERE key='BLDG' ORDER BY description" />
    ' This will populate the list taking the control's sel_sql attribute.
    Friend Sub PG_PopulateListItems(ByRef CtrlColl As ControlCollection)

        Dim lc As ListControl
        Dim RadCB As RadComboBox

        ' Depth-first walk: each control is tried as a ListControl first and as a RadComboBox only
        ' if that cast fails, so list controls nested inside panels, templates or user controls
        ' are reached too.
        For Each ctrl As Control In CtrlColl
            lc = TryCast(ctrl, ListControl)
            If lc IsNot Nothing Then
                PG_TryPopulateList(lc)
            Else
                RadCB = TryCast(ctrl, RadComboBox)
                If RadCB IsNot Nothing Then PG_TryPopulateList(RadCB)
            End If
            ' The recursion goes into children whether or not the parent was a list, so one call
            ' covers the whole subtree below CtrlColl.
            If ctrl.HasControls() Then PG_PopulateListItems(ctrl.Controls)
        Next

    End Sub

    Friend Sub PG_TryPopulateList(ByRef ListCtrl As ListControl)

        ' Attributes returns Nothing when sel_sql is absent, and the list is then left untouched.
        ' A query that is present goes through CheckSanitizeSelectSQL, which empties it when it
        ' holds a comment marker, and an emptied query also leaves the list untouched.
        Dim SelSQL As String = ListCtrl.Attributes("sel_sql")
        If SelSQL IsNot Nothing Then
            SelSQL = CheckSanitizeSelectSQL(SelSQL)
            ' Rows are appended after whatever items the markup or an earlier call already put in
            ' the list; existing items are not cleared.
            If Len(SelSQL) > 0 Then _PopulateListItems(ListCtrl, SelSQL)
        End If

    End Sub

    Friend Sub PG_TryPopulateList(ByRef RadCB As RadComboBox)

        ' Same rules as the ListControl overload: a missing sel_sql, or one that holds a comment
        ' marker, leaves the Telerik combo box unchanged.
        Dim SelSQL As String = RadCB.Attributes("sel_sql")
        If SelSQL IsNot Nothing Then
            SelSQL = CheckSanitizeSelectSQL(SelSQL)
            If Len(SelSQL) > 0 Then _PopulateListItems(RadCB, SelSQL)
        End If

    End Sub

    Private Sub _PopulateListItems(ByRef ListCtrl As ListControl, SelectSQL As String)

        Dim DT As DataTable = Nothing
        Dim intInd As Integer, intTxtInd As Integer

        ' ExecSQLDR returns the number of rows filled, or -1 on failure, so the list is changed
        ' only when the query produced at least one row.
        If ExecSQLDR(SelectSQL, DT) > 0 Then
            ' With a single column, each value serves as both the text and the value of the item.
            If DT.Columns.Count = 1 Then
                For Each R As DataRow In DT.Rows
                    Try : ListCtrl.Items.Add(New ListItem(NZStr(R(0))))
                    Catch ex As Exception
                    End Try
                Next
            ElseIf DT.Columns.Count > 1 Then
                ' 2022-05-03 - convert to name based datarow values to permit for different names to be specified
                Try : intInd = DT.Columns.Item(ListCtrl.DataValueField).Ordinal
                Catch errMH1 As Exception
                    ' When DataValueField is empty or names no column, Columns.Item returns
                    ' Nothing and reading Ordinal throws, so the value falls back to the first
                    ' column. The text falls back to the second column the same way. Example: for
                    ' "SELECT value,description ..." with neither property set, the value comes
                    ' from value and the text from description; on a three-column query with both
                    ' properties set, the columns are found by name whatever their position.
                    intInd = 0
                End Try
                Try : intTxtInd = DT.Columns.Item(ListCtrl.DataTextField).Ordinal
                Catch errMH2 As Exception
                    intTxtInd = 1
                End Try
                For Each R As DataRow In DT.Rows
                    ' A row whose item cannot be created or added is skipped without notice, and
                    ' the loop continues; NZStr turns DBNull cells into empty strings.
                    Try : ListCtrl.Items.Add(New ListItem(NZStr(R(intTxtInd)), NZStr(R(intInd))))
                    Catch ex As Exception
                    End Try
                Next
            End If
        End If

    End Sub

    Private Sub _PopulateListItems(ByRef RadCB As RadComboBox, SelectSQL As String)

        Dim DT As DataTable = Nothing
        Dim intInd As Integer, intTxtInd As Integer

        ' Mirrors the ListControl version, including the name lookup of DataValueField and
        ' DataTextField with fallbacks to columns 0 and 1, but builds RadComboBoxItem objects.
        If ExecSQLDR(SelectSQL, DT) > 0 Then
            If DT.Columns.Count = 1 Then
                For Each R As DataRow In DT.Rows
                    Try : RadCB.Items.Add(New RadComboBoxItem(NZStr(R(0))))
                    Catch ex As Exception

                    End Try
                Next
            ElseIf DT.Columns.Count > 1 Then
                Try : intInd = DT.Columns.Item(RadCB.DataValueField).Ordinal
                Catch errMH1 As Exception
                    intInd = 0
                End Try
                Try : intTxtInd = DT.Columns.Item(RadCB.DataTextField).Ordinal
                Catch errMH2 As Exception
                    intTxtInd = 1
                End Try
                For Each R As DataRow In DT.Rows
                    Try : RadCB.Items.Add(New RadComboBoxItem(NZStr(R(intTxtInd)), NZStr(R(intInd))))
                    Catch ex As Exception

                    End Try
                Next
            End If
        End If

    End Sub

    ' Set the selected value for a list control server-side based on the "sel_tryval" attribute
    '  EACH: <asp:DropDownList ID="ddl_bldgno" runat="server" 
    '                          sel_fld="invc_at_bldgno_nu" sel_tryval=""
    '                          sel_grp="header" upd_fld="invc_at_bldgno_nu" upd_dbtype="DBstr" upd_ifempty="null" upd_grp="header" 
    '                          sel_sql="SELECT value,description FROM utl_lookup WHERE key='BLDG' ORDER BY description" 
    Friend Sub PG_TryAssignListItems(ByRef CtrlColl As ControlCollection)

        Dim lc As ListControl
        Dim RadCB As RadComboBox
        ' Same depth-first walk as PG_PopulateListItems. Call it after the lists have been filled,
        ' because a selection only succeeds against items that are already present.
        For Each ctrl As Control In CtrlColl
            lc = TryCast(ctrl, ListControl)
            If lc IsNot Nothing Then
                PG_TryAssignList(lc)
            Else
                RadCB = TryCast(ctrl, RadComboBox)
                If RadCB IsNot Nothing Then PG_TryAssignList(RadCB)
            End If
            If ctrl.HasControls() Then PG_TryAssignListItems(ctrl.Controls)
        Next

    End Sub

    Friend Sub PG_TryAssignList(ByRef ListCtrl As ListControl)

        ' A missing sel_tryval leaves the current selection alone; an empty one is still applied.
        Dim SelVal As String = ListCtrl.Attributes("sel_tryval")
        If SelVal IsNot Nothing Then
            ' Clearing first means a value that is not among the items leaves the list with
            ' nothing explicitly selected, instead of keeping an earlier choice. AssignDDL is told
            ' not to add the missing value, and its default case-insensitive matching applies.
            ListCtrl.ClearSelection()
            AssignDDL(SelVal, ListCtrl, AddIfNotPresent:=False)
        End If

    End Sub

    Friend Sub PG_TryAssignList(ByRef RadCB As RadComboBox)

        Dim SelVal As String = RadCB.Attributes("sel_tryval")
        If SelVal IsNot Nothing Then
            ' The value is matched against item values first and item text second; when neither
            ' matches, the combo box keeps whatever it had selected.
            Dim index As Integer = RadCB.FindItemIndexByValue(SelVal)
            If index >= 0 Then
                RadCB.SelectedIndex = index
            Else
                index = RadCB.FindItemIndexByText(SelVal)
                If index >= 0 Then RadCB.SelectedIndex = index
            End If
        End If

    End Sub
#End Region

#Region "Custom Frame for Building Model Form - SELECTs)"

    ' Usage:
    '  Builds a SELECT statement based on the 'sel_fld' asp-control attributes of the given sel_grp
    '  and returns the resulting DataTable
    '
    Friend Function PG_GetSelectDataTable(ByRef CtrlColl As System.Web.UI.ControlCollection,
                               ByVal sel_grp As String,
                               ByVal FromSQL As String, ByVal WhereSQL As String,
                               Optional AdditionalSelectFields As String = "") As DataTable
        ' PG_GetSelectSQL returns an empty string when no control in the group has a usable
        ' sel_fld and AdditionalSelectFields is empty; the fill of that empty command then fails,
        ' so the result is an empty DataTable rather than Nothing, and the error appears only in
        ' the log.
        Dim mySelStr As String = PG_GetSelectSQL(CtrlColl, sel_grp, FromSQL, WhereSQL, AdditionalSelectFields)
        Dim oDT As DataTable = Nothing, errMsg As String = ""
        ExecSQLDR(mySelStr, oDT, SQLErrMsg:=errMsg)
        Return oDT
    End Function

    Friend Function PG_GetSelectSQL(ByRef CtrlColl As ControlCollection,
                                ByVal sel_grp As String,
                                ByVal FromSQL As String, ByVal WhereSQL As String,
                                Optional ByVal AdditionalSelectFields As String = "") As String

        Dim strSelect As String = String.Empty, strOut As String = String.Empty

        PG_GetSelectPartSQL(CtrlColl, sel_grp, strSelect)
        ' Example: if the group yields "[a],[b]" and AdditionalSelectFields is "GETDATE() AS now",
        ' the list becomes "[a],[b],GETDATE() AS now"; the extra text is inserted as given.
        If Len(AdditionalSelectFields) > 0 Then strSelect &= IIf(Len(strSelect) > 0, ",", "") & AdditionalSelectFields
        '  Finally put it all together
        If Len(strSelect) > 0 Then strOut = "SELECT " & strSelect & " FROM " & FromSQL & " WHERE " & WhereSQL
        ' strOut stays empty when the SELECT list is empty, because FROM and WHERE are never
        ' emitted without fields. Otherwise WHERE is always emitted, so WhereSQL must not be
        ' empty; a condition such as 1=1 selects every row.
        PG_GetSelectSQL = strOut

    End Function

    ' For selecting out fields into a SELECT statement based on the 'sel_fld' and 'sel_alias' asp-control attributes
    '   Example:  <asp:TextBox ID="txt_reqstan_bk" MaxLength="15" runat="server" sel_fld="ln_amt" sel_grp="dtlbk"></asp:TextBox>
    '          >> Would add the field "ln_amt"
    ' CAVEAT: A field already contained in the SELECT part is not added again, so fields with the same
    '   name from different tables of a JOIN cannot both be selected this way.
    Friend Sub PG_GetSelectPartSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                               ByVal sel_grp As String,
                          ByRef SelectPartSQL As String)

        ' A Nothing accumulator is treated as empty, so the first field is written without a
        ' leading comma.
        If SelectPartSQL Is Nothing Then SelectPartSQL = ""

        Dim WC As WebControl, sel_fld As String, sel_grp_f As String, sel_alias As String

        For Each Ctrl As Control In CtrlColl
            WC = TryCast(Ctrl, WebControl)
            If WC IsNot Nothing Then
                sel_grp_f = NZStr(WC.Attributes("sel_grp"))
                sel_fld = WC.Attributes("sel_fld")
                ' The group test ignores case, and a control with no sel_grp matches only when
                ' sel_grp is passed as an empty string or Nothing.
                If sel_fld IsNot Nothing And StrComp(sel_grp_f, sel_grp, CompareMethod.Text) = 0 Then
                    ' CheckSanitizeField raises an error for forbidden character sequences, and
                    ' that error reaches the caller. Otherwise it returns the name in brackets and
                    ' keeps a table prefix here, so t.amt becomes [t].[amt].
                    sel_fld = CheckSanitizeField(sel_fld, AllowFieldPrefix:=True)
                    ' A bracketed name needs more than two characters, so a value that reduces to
                    ' [] or to an empty string is ignored.
                    If Len(sel_fld) > 2 Then
                        ' Duplicates are found by a case-insensitive substring test on the
                        ' bracketed form. [amt] is therefore skipped once [amt] or [t].[amt] is
                        ' present, while [ln_amt] does not block [amt].
                        If InStr(SelectPartSQL, sel_fld, CompareMethod.Text) <= 0 Then
                            ' sel_alias is bracketed without any prefix; a missing alias attribute
                            ' yields an empty string and so no AS clause.
                            sel_alias = CheckSanitizeField(WC.Attributes("sel_alias"), AllowFieldPrefix:=False)
                            If Len(sel_alias) > 0 Then sel_alias = " AS " & sel_alias
                            If Len(SelectPartSQL) > 0 Then
                                SelectPartSQL &= "," & sel_fld & sel_alias
                            Else
                                SelectPartSQL = sel_fld & sel_alias
                            End If
                        End If
                    End If
                End If
            End If
            ' SelectPartSQL is passed ByRef into the recursion, so fields from nested controls
            ' gather into one comma-separated list in the order of the control tree.
            If Ctrl.HasControls Then PG_GetSelectPartSQL(Ctrl.Controls, sel_grp, SelectPartSQL)
        Next

    End Sub
#End Region

#Region "Custom Framing for Building Model Form Data Manipulations (upd/ins)"

    ' For Upsert (Update/Insert), takes 2 FORMATS:
    '   1. UPDATE <tbl> SET <set part> WHERE <where part> IF @@ROWCOUNT=0 INSERT INTO <insert part>
    '   2. BEGIN TRY INSERT INTO <insert part> END TRY
    '      BEGIN CATCH END CATCH IF @@ROWCOUNT=0 UPDATE <tbl> SET <set part> WHERE <where part>
    '    TryUpdateFirstThenInsert = True  - format 1
    '    TryUpdateFirstThenInsert = False - format 2
    Friend Function PG_GetUpsertPartSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                                        ByVal upd_grp As String,
                                        ByVal TableName As String, ByVal WhereSQL As String,
                                        ByVal TryUpdateFirstThenInsert As Boolean,
                                        Optional ByVal AddnUpdateSetStatements As String = "",
                                        Optional ByVal AddnInsertFieldPartSQL As String = "",
                                        Optional ByVal AddnInsertValuePartSQL As String = "") As String

        Dim UpdSetPartSQL As String = String.Empty, UpsertSQL As String = String.Empty,
            InsertSQL As String = String.Empty,
            UpdateSQL As String = String.Empty
        ' The Sub overload fills all three parts in one pass. The insert lists start from the
        ' additional field and value text, so a control whose bracketed field name already appears
        ' there is not added twice.
        Call PG_GetUpsertPartSQL(CtrlColl, upd_grp,
                                 AddnInsertFieldPartSQL, AddnInsertValuePartSQL,
                                 UpdSetPartSQL)
        ' An upsert is built only when the insert field list, the insert value list and the update
        ' SET list are all non-empty; otherwise the result is an empty string.
        ' AddnUpdateSetStatements is appended after this test, so additional SET text alone cannot
        ' produce a statement.
        If Len(AddnInsertFieldPartSQL) > 0 And Len(AddnInsertValuePartSQL) > 0 And Len(UpdSetPartSQL) > 0 Then
            InsertSQL = "INSERT INTO " & TableName & " (" & AddnInsertFieldPartSQL & ") VALUES (" & AddnInsertValuePartSQL & ")"
            If Len(AddnUpdateSetStatements) > 0 Then UpdSetPartSQL &= IIf(Len(UpdSetPartSQL) > 0, ",", "") & AddnUpdateSetStatements
            UpdateSQL = "UPDATE " & TableName & " SET " & UpdSetPartSQL & " WHERE " & WhereSQL
            If TryUpdateFirstThenInsert Then
                ' Example with TableName t and WhereSQL id=5: format 1 gives "UPDATE t SET
                ' [a]=N'x' WHERE id=5 IF @@ROWCOUNT=0 INSERT INTO t ([a]) VALUES (N'x');".
                ' WhereSQL is not applied to the insert, so key values reach the new row only
                ' through controls or the additional insert text.
                UpsertSQL = UpdateSQL & " IF @@ROWCOUNT=0 " & InsertSQL & ";"
            Else
                ' In format 2, any error from the insert is caught and discarded by the empty
                ' CATCH block before the UPDATE is considered.
                UpsertSQL = "BEGIN TRY " & InsertSQL & " END TRY BEGIN CATCH END CATCH IF @@ROWCOUNT=0 " & UpdateSQL & ";"
            End If
        End If
        PG_GetUpsertPartSQL = UpsertSQL

    End Function

    ' For Inserts
    Friend Function PG_GetInsertSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                                        ByVal upd_grp As String,
                                        ByVal TableName As String,
                                        Optional ByVal AdditionalFieldPartSQL As String = "",
                                        Optional ByVal AdditionalValuePartSQL As String = "") As String

        Dim InsertSQL As String = String.Empty
        ' The group's fields are appended to the additional lists, which were received ByVal, so
        ' the caller's strings are unchanged. A statement is produced whenever the field list is
        ' non-empty, even if it came only from the additional text.
        Call PG_GetInsertPartSQL(CtrlColl, upd_grp, AdditionalFieldPartSQL, AdditionalValuePartSQL)
        If Len(AdditionalFieldPartSQL) > 0 Then
            InsertSQL = "INSERT INTO " & TableName & " (" & AdditionalFieldPartSQL & ") VALUES (" & AdditionalValuePartSQL & ")"
        End If
        PG_GetInsertSQL = InsertSQL

    End Function

    ' For Updates
    Friend Function PG_GetUpdateSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                                        ByVal upd_grp As String,
                                        ByVal TableNameOrAlias As String, ByVal WhereSQL As String,
                                        Optional ByVal FromSQL As String = "",
                                        Optional ByVal AdditionalSetStatements As String = "") As String

        Dim UpdSetPartSQL As String = String.Empty, UpdateSQL As String = String.Empty
        ' SET pairs from the controls come first and AdditionalSetStatements follows after a
        ' comma; with neither, the result is an empty string.
        Call PG_GetUpdatePartSQL(CtrlColl, upd_grp, UpdSetPartSQL)
        If Len(AdditionalSetStatements) > 0 Then UpdSetPartSQL &= IIf(Len(UpdSetPartSQL) > 0, ",", "") & AdditionalSetStatements
        If Len(UpdSetPartSQL) > 0 Then
            ' With FromSQL the statement takes the UPDATE alias SET ... FROM ... WHERE form, so
            ' TableNameOrAlias can be an alias defined inside FromSQL.
            If Len(FromSQL) > 0 Then
                UpdateSQL = "UPDATE " & TableNameOrAlias & " SET " & UpdSetPartSQL & " FROM " & FromSQL & " WHERE " & WhereSQL
            Else
                UpdateSQL = "UPDATE " & TableNameOrAlias & " SET " & UpdSetPartSQL & " WHERE " & WhereSQL
            End If
        End If
        PG_GetUpdateSQL = UpdateSQL

    End Function

    '  Usage - Call to get the update and insert parts for the webcontrols in the PAGE with attribute upd_grp="u1"
    '  Recursive call to self
    Friend Sub PG_GetUpsertPartSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                                   ByVal upd_grp As String,
                                   ByRef InsertFieldPartSQL As String, ByRef InsertValuePartSQL As String,
                                   ByRef UpdatePartSQL As String,
                                   Optional ByRef _UpdFieldList As String = "")

        Dim WC As WebControl, UpdtGrp_search As String

        ' Each matching control adds to both the update list and the insert lists in the same
        ' visit, so the two follow the same control order.
        For Each Ctrl As Control In CtrlColl

            WC = TryCast(Ctrl, WebControl)
            If WC IsNot Nothing Then
                UpdtGrp_search = NZStr(WC.Attributes("upd_grp"))
                If StrComp(UpdtGrp_search, upd_grp, CompareMethod.Text) = 0 Then
                    '  we have the correct upd_grp!
                    Call PG_GetUpdatePartSQL(WC, UpdatePartSQL, _UpdFieldList)
                    ' _UpdFieldList is shared ByRef across the recursion and holds the bracketed
                    ' names already used in SET, such as "[a][b]"; the insert side checks for
                    ' duplicates against InsertFieldPartSQL itself.
                    Call PG_GetInsertPartSQL(WC, InsertFieldPartSQL, InsertValuePartSQL)
                End If
            End If
            If Ctrl.HasControls Then PG_GetUpsertPartSQL(Ctrl.Controls, upd_grp, InsertFieldPartSQL, InsertValuePartSQL, UpdatePartSQL, _UpdFieldList)

        Next

    End Sub

    '  This works no matter how deeply the aspx controls are nested due to the recursive approach
    '     - must pass back the UpdatePartSQL from each call otherwise the upd fields would
    '       not accumulate in a single updpartsql string
    '  Recursive call to self
    Friend Sub PG_GetUpdatePartSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                                   ByVal upd_grp As String,
                                   ByRef UpdatePartSQL As String,
                                   Optional ByRef _UpdFieldList As String = "")

        Dim WC As WebControl, UpdtGrp_search As String

        For Each Ctrl As Control In CtrlColl

            WC = TryCast(Ctrl, WebControl)
            If WC IsNot Nothing Then
                UpdtGrp_search = NZStr(WC.Attributes("upd_grp"))
                ' Only controls whose upd_grp equals the requested group, ignoring case, are
                ' written. _UpdFieldList starts empty unless the caller seeds it with bracketed
                ' names to exclude.
                If StrComp(UpdtGrp_search, upd_grp, CompareMethod.Text) = 0 Then
                    '  we have the correct upd_grp!
                    Call PG_GetUpdatePartSQL(WC, UpdatePartSQL, _UpdFieldList)
                End If
            End If
            If Ctrl.HasControls Then PG_GetUpdatePartSQL(Ctrl.Controls, upd_grp, UpdatePartSQL, _UpdFieldList)

        Next

    End Sub

    ''' <summary>
    ''' Collects the INSERT field and value lists for one upd_grp, walking nested controls in the
    ''' same way as the update walk; both lists are shared ByRef so they stay aligned position by
    ''' position.
    ''' </summary>
    Friend Sub PG_GetInsertPartSQL(ByRef CtrlColl As System.Web.UI.ControlCollection,
                                   ByVal upd_grp As String,
                                   ByRef InsertFieldPartSQL As String, ByRef InsertValuePartSQL As String)

        Dim WC As WebControl, UpdtGrp_search As String

        For Each Ctrl As Control In CtrlColl
            WC = TryCast(Ctrl, WebControl)
            If WC IsNot Nothing Then
                UpdtGrp_search = NZStr(WC.Attributes("upd_grp"))
                If StrComp(UpdtGrp_search, upd_grp, CompareMethod.Text) = 0 Then
                    Call PG_GetInsertPartSQL(WC, InsertFieldPartSQL, InsertValuePartSQL)
                End If
            End If
            If Ctrl.HasControls Then PG_GetInsertPartSQL(Ctrl.Controls, upd_grp, InsertFieldPartSQL, InsertValuePartSQL)
        Next

    End Sub

    ''' <summary>
    ''' Appends one [field]=value pair for a single control: upd_fld gives the column, upd_dbtype
    ''' the quoting, and upd_ifempty what to write when the control has no value.
    ''' </summary>
    Private Sub PG_GetUpdatePartSQL(ByRef WC As WebControl,
                                            ByRef UpdatePartSQL As String,
                                            Optional ByRef _UpdFieldList As String = "")

        Dim upd_fld As String = WC.Attributes("upd_fld")
        If upd_fld IsNot Nothing Then
            ' Unlike the SELECT side, table prefixes are dropped here, so t.amt and [t].[amt] both
            ' become [amt].
            upd_fld = CheckSanitizeField(upd_fld, AllowFieldPrefix:=False)
            If Len(upd_fld) > 2 Then
                ' A field already set earlier in this walk is skipped, so when two controls share
                ' an upd_fld the first in control order wins.
                If InStr(_UpdFieldList, upd_fld, CompareMethod.Text) <= 0 Then
                    Dim ctrlData As String = _GetControlData(WC),
                        fldDBType As DBType = _GetDBTypeFrString(WC.Attributes("upd_dbtype")),
                        IfEmpty As String = NZStr(WC.Attributes("upd_ifempty"))
                    ' Non-empty control text is quoted according to upd_dbtype; for example,
                    ' O'Brien with the default type becomes N'O''Brien'.
                    If Len(ctrlData) > 0 Then
                        '  set data into Field_Value_PartSQL
                        If Len(UpdatePartSQL) > 0 Then UpdatePartSQL &= ","
                        UpdatePartSQL &= upd_fld & "=" & SQLQuotes(ctrlData, fldDBType)
                        _UpdFieldList &= upd_fld
                    Else
                        ' With empty control data, "null" writes =NULL and "skip" writes nothing;
                        ' the comparisons ignore case. Any other upd_ifempty value, including a
                        ' missing attribute, is itself quoted as the column value. With no
                        ' attribute this gives =N'' for the default type, and =NULL for numeric or
                        ' date types, because an empty string is neither numeric nor a date.
                        If StrComp(IfEmpty, "null", CompareMethod.Text) = 0 Then
                            If Len(UpdatePartSQL) > 0 Then UpdatePartSQL &= ","
                            UpdatePartSQL &= upd_fld & "=NULL"
                            _UpdFieldList &= upd_fld
                        ElseIf StrComp(IfEmpty, "skip", CompareMethod.Text) <> 0 Then
                            If Len(UpdatePartSQL) > 0 Then UpdatePartSQL &= ","
                            UpdatePartSQL &= upd_fld & "=" & SQLQuotes(IfEmpty, fldDBType)
                            _UpdFieldList &= upd_fld
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    '  For InsertFields part of the control's upd_fld attribute as long as:
    '    1) it's not blank and
    '    2) it's not already in the FieldPartSQL
    '  The insert SQL is structured as
    '              INSERT INTO <tbl> (<FieldList>) VALUES (<ValueList>)
    Private Sub PG_GetInsertPartSQL(ByRef WC As WebControl,
                                           ByRef FieldPartSQL As String, ByRef ValuePartSQL As String)

        ' Same attribute rules as the update version, but the duplicate test runs against
        ' FieldPartSQL, and the field and value lists grow together so the nth field always pairs
        ' with the nth value.
        Dim upd_fld As String = WC.Attributes("upd_fld")
        If upd_fld IsNot Nothing Then
            upd_fld = CheckSanitizeField(upd_fld, AllowFieldPrefix:=False)
            If Len(upd_fld) > 2 Then
                If InStr(FieldPartSQL, upd_fld, CompareMethod.Text) <= 0 Then
                    Dim ctrlData As String = _GetControlData(WC),
                        fldDBType As DBType = _GetDBTypeFrString(WC.Attributes("upd_dbtype")),
                        IfEmpty As String = NZStr(WC.Attributes("upd_ifempty"))
                    If Len(ctrlData) > 0 Then
                        If Len(FieldPartSQL) > 0 Then FieldPartSQL &= ","
                        If Len(ValuePartSQL) > 0 Then ValuePartSQL &= ","
                        FieldPartSQL &= upd_fld
                        ValuePartSQL &= SQLQuotes(ctrlData, fldDBType)
                    Else
                        '  INSERTS are normally on a brand new row, so "null" vs "empty" (empty='') is sort of moot point
                        If StrComp(IfEmpty, "null", CompareMethod.Text) = 0 Then
                            If Len(FieldPartSQL) > 0 Then FieldPartSQL &= ","
                            If Len(ValuePartSQL) > 0 Then ValuePartSQL &= ","
                            FieldPartSQL &= upd_fld
                            ' The "null" case quotes the empty control data rather than writing
                            ' NULL, so string types insert N'' or '', while date and numeric types
                            ' yield NULL.
                            ValuePartSQL &= SQLQuotes(ctrlData, fldDBType)
                        ElseIf StrComp(IfEmpty, "skip", CompareMethod.Text) <> 0 Then
                            If Len(FieldPartSQL) > 0 Then FieldPartSQL &= ","
                            If Len(ValuePartSQL) > 0 Then ValuePartSQL &= ","
                            FieldPartSQL &= upd_fld
                            ValuePartSQL &= SQLQuotes(IfEmpty, fldDBType)
                        End If
                    End If
                End If
            End If
        End If

    End Sub


#End Region

#Region "Get/Assign Control Value Data - Server-Side"

    ' Get Control Value
    ' Get the value in the control server-side to save to the databases
    Friend Function _GetControlData(ByVal WebCtrl As WebControl) As String

        Dim t As TextBox,
            b As CheckBox,
            l As ListControl,
            rt As RadTextBox,
            rc As RadComboBox,
            rd As RadDatePicker

        ' Casts are tried in a fixed order and the first match wins. RadioButton derives from
        ' CheckBox and so yields 1 or 0, and a list returns the value of its first selected item,
        ' or an empty string when none is selected.
        t = TryCast(WebCtrl, TextBox)
        If t IsNot Nothing Then Return t.Text

        l = TryCast(WebCtrl, ListControl)
        If l IsNot Nothing Then Return l.SelectedValue

        b = TryCast(WebCtrl, CheckBox)
        If b IsNot Nothing Then
            If b.Checked Then Return "1" Else Return "0"
        End If

        rt = TryCast(WebCtrl, RadTextBox)
        If rt IsNot Nothing Then Return rt.Text

        rd = TryCast(WebCtrl, RadDatePicker)
        ' DbSelectedDate is Nothing when no date is picked, and NZStr turns that into an empty
        ' string. Otherwise the value is converted to text with CStr and parsed again by IsDate
        ' inside SQLQuotes.
        If rd IsNot Nothing Then Return NZStr(rd.DbSelectedDate)

        rc = TryCast(WebCtrl, RadComboBox)
        If rc IsNot Nothing Then Return rc.SelectedValue

        ' Any other WebControl type, such as a Label, yields an empty string, which the callers
        ' treat as no data and resolve through upd_ifempty.
        Return ""

    End Function

    ' Maps the control's "upd_dbtype" attribute to a DBType, defaults to DBStringN
    Private Function _GetDBTypeFrString(ByVal strDBType As String) As DBType

        ' A missing attribute gives DBStringN.
        If strDBType Is Nothing Then Return DBType.DBStringN

        ' Matching is on the lower-cased text, so "NUM" and "num" agree. Names not listed here,
        ' such as "bit" or "guid", fall back to DBStringN, so DBBit, DBGuid and DBFunction cannot
        ' be chosen through upd_dbtype.
        Select Case LCase(strDBType)
            Case "nstr", "dbstringn" : Return DBType.DBStringN
            Case "str", "dbstring" : Return DBType.DBString
            Case "date", "dbdate" : Return DBType.DBDate
            Case "datetime", "dbdatetime" : Return DBType.DBDateTime
            Case "shortdatetime", "dbshortdatetime" : Return DBType.DBShortDateTime
            Case "num", "numeric", "dbnumeric" : Return DBType.DBNumeric
            Case Else
                Return DBType.DBStringN
        End Select

    End Function

#End Region

#Region "Assign Server Side Value to a DDL Item"

    ' === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === === 
    ' Auto Assign List Control
    Friend Function AssignDDL(ByVal Value As Object, ByVal NameOfDDL As String, ByRef ASPXPage As Page,
                              Optional AddIfNotPresent As Boolean = True, Optional Text As String = "",
                              Optional Index As Integer = 0,
                              Optional IgnoreCase As Boolean = True) As Boolean

        ' FindControl searches only the page's own naming container. A control found there that is
        ' not a ListControl makes CType raise an error, because this overload has no handler; when
        ' nothing is found, the function returns False.
        Dim DDL As ListControl = CType(ASPXPage.FindControl(NameOfDDL), ListControl)
        If DDL Is Nothing Then Exit Function Else Return AssignDDL(Value, DDL,
                                                                   AddIfNotPresent, Text, Index, IgnoreCase)

    End Function

    Friend Function AssignDDL(ByVal Value As Object, ByRef DDL As ListControl,
                              Optional AddIfNotPresent As Boolean = True,
                              Optional Text As String = "",
                              Optional Index As Integer = 0,
                              Optional IgnoreCase As Boolean = True) As Boolean

        ' Any runtime error in this overload jumps to L0, and the function returns False.
        On Error GoTo L0

        Dim Item As ListItem

        AssignDDL = False
        ' An exact value match is tried first. Only after that, and only when IgnoreCase is True,
        ' are the items scanned for a case-insensitive match, so "abc" selects an item whose value
        ' is "ABC".
        If DDL.Items.FindByValue(NZStr(Value)) IsNot Nothing Then
            DDL.SelectedValue = NZStr(Value) : Return True
        ElseIf IgnoreCase Then
            For Each Item In DDL.Items
                If UCase(Item.Value) = UCase(NZStr(Value)) Then DDL.SelectedValue = Item.Value : Return True
            Next
        End If

        If AddIfNotPresent Then
            ' Index is clamped to the range 0 through Items.Count before inserting. For example,
            ' Index 7 on a three-item list appends at position 3, and Index -2 inserts at the top.
            Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
            If Len(Text) > 0 Then
                ' Text, when given, becomes the display text of the new item; otherwise the value
                ' itself is shown.
                DDL.Items.Insert(Index, New ListItem(Text, NZStr(Value)))
            Else
                DDL.Items.Insert(Index, New ListItem(NZStr(Value), NZStr(Value)))
            End If
            DDL.SelectedIndex = Index : Return True

        Else
            ' With AddIfNotPresent False and no match, the selection is left as it was and False
            ' is returned.
            Exit Function
        End If

L0:
        Return False

    End Function
#End Region

#Region "Sub-Procedure for Adding Specific Field into SQL Procedure"
    ' Helper for Update - checks and adds a field into the SQL if data is not empty. 
    ' Data can be scalar, string or Date
    Friend Sub AddUpdField(ByRef PartSQL As String,
                        ByVal FieldData As Object, ByVal FieldName As String,
                        Optional DataType As DBType = DBType.DBStringN,
                        Optional SaveNULL As Boolean = False)

        ' Unlike the attribute-driven builders, this uses SanitizeField, which strips forbidden
        ' sequences instead of raising and cuts the name to 30 characters before bracketing.
        FieldName = SanitizeField(FieldName)
        ' CheckNothing decides what counts as empty: for string and numeric types only a null
        ' reference counts, so an empty string is still written as N''; for date and GUID types an
        ' empty string also counts as nothing. SaveNULL then chooses between writing =NULL and
        ' leaving the field out.
        If Not CheckNothing(FieldData, DataType) Then
            PartSQL = IIf(Len(PartSQL) > 0, PartSQL & ",", "") & FieldName & "=" & SQLQuotes(FieldData, DataType)
        Else
            If SaveNULL Then PartSQL = IIf(Len(PartSQL) > 0, PartSQL & ",", "") & FieldName & "=NULL"
        End If

    End Sub

    ' Helper for Insert - checks and adds a field into the SQL if data is not empty. 
    ' Data can be scalar, string or Date
    Friend Sub AddInsertField(ByRef FieldSQL As String, ByRef ValueSQL As String,
                        ByVal FieldData As Object, ByVal FieldName As String,
                        Optional DataType As DBType = DBType.DBStringN)

        ' There is no SaveNULL here, so an empty value leaves the field out of both lists; the
        ' name and value are appended together to keep them paired.
        If Not CheckNothing(FieldData, DataType) Then
            FieldName = SanitizeField(FieldName)
            FieldSQL = IIf(Len(FieldSQL) > 0, FieldSQL & ",", "") & FieldName
            ValueSQL = IIf(Len(ValueSQL) > 0, ValueSQL & ",", "") & SQLQuotes(FieldData, DataType)
        End If

    End Sub

    ' Helper for Select - checks and adds a field into the SQL if data is not NOTHING. 
    ' Data can be NULL (empty)
    Friend Sub AddSelField(ByRef FieldSQL As String,
                        ByVal FieldData As Object, ByVal FieldName As String)

        ' Only a null reference omits the field. Any other value, including DBNull or an empty
        ' string, adds the bracketed name, and the value itself is never used.
        If FieldData IsNot Nothing Then
            FieldName = SanitizeField(FieldName)
            FieldSQL = IIf(Len(FieldSQL) > 0, FieldSQL & ",", "") & FieldName
        End If

    End Sub

#End Region

#Region "Sub to Build Database Values"
    ' checks if data is NOTHING - for dates and guids, also checks if EMPTY
    Friend Function CheckNothing(ByVal Data As Object, ByVal DataType As DBType) As Boolean

        ' Any error raised by the comparison is ignored, and the result stays False, so the value
        ' is treated as present.
        On Error Resume Next

        Select Case DataType
            ' For date and GUID types the test uses VB equality with Nothing, so an empty string
            ' counts as nothing as well as a null reference; other types use a reference test, so
            ' only Nothing counts.
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime, DBType.DBGuid
                If Data = Nothing Then CheckNothing = True
            Case Else
                If Data Is Nothing Then CheckNothing = True
        End Select

    End Function

    ' Format data into DB value with single quotes
    Friend Function SQLQuotes(ByVal Data As Object,
                          Optional DataType As DBType = DBType.DBStringN) As String

        Dim strData As String

        ' Each branch returns a complete SQL literal ready to concatenate. The string branches
        ' double embedded single quotes, so it's becomes N'it''s' under DBStringN and 'it''s'
        ' under DBString.
        Select Case DataType
            Case DBType.DBString
                If TypeOf (Data) Is Guid Then
                    Return "'" & CType(Data, Guid).ToString("D") & "'"
                Else
                    Data = Replace(Data, Chr(146), "'")
                    Return "'" & Replace(Data, "'", "''") & "'"
                End If
            Case DBType.DBStringN
                If TypeOf (Data) Is Guid Then
                    Return "N'" & CType(Data, Guid).ToString("D") & "'"
                Else
                    Data = Replace(Data, Chr(146), "'") ' typographic apostrophe to plain apostrophe
                    Return "N'" & Replace(Data, "'", "''") & "'"
                End If
            Case DBType.DBDate
                If IsDate(Data) Then
                    ' Dates are rendered as day, abbreviated month name and four-digit year, with
                    ' the month name taken from the current culture. Text that IsDate cannot parse
                    ' becomes the bare keyword NULL.
                    Return "'" & Format(CDate(Data), "d MMM yyyy") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBDateTime
                If IsDate(Data) Then
                    ' DBDateTime adds a 12-hour time with seconds and an AM/PM designator;
                    ' DBShortDateTime below drops the seconds.
                    Return "'" & Format(CDate(Data), "d MMM yyyy hh:mm:ss tt") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBShortDateTime
                If IsDate(Data) Then
                    Return "'" & Format(CDate(Data), "d MMM yyyy hh:mm tt") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBNumeric
                If IsNumeric(Data) Then
                    ' Only values that IsNumeric accepts reach _FormatSQLNumber, so text such as
                    ' abc, or an empty string, becomes NULL.
                    Return _FormatSQLNumber(Data)
                Else
                    Return "NULL"
                End If
            Case DBType.DBFunction
                Return NZStr(Data) ' passes functions as is, no quotes.
            Case DBType.DBBit
                ' Bit values are matched on their lower-cased text. True, yes, checked, 1 and -1
                ' give 1; an empty string, 0, no and false give 0; anything else, such as 2, gives
                ' NULL.
                strData = LCase(Data)
                Select Case strData
                    Case "1", "-1", "checked", "yes", "true"
                        Return "1"
                    Case "", "0", "no", "false"
                        Return "0"
                    Case Else
                        Return "NULL"
                End Select
            Case DBType.DBGuid
                ' A Guid value is written in the hyphenated D form, or as NULL when it compares
                ' equal to Nothing; any other value is quoted as a string without the N prefix.
                If TypeOf (Data) Is Guid Then
                    If Data = Nothing Then
                        Return "NULL"
                    Else
                        Return "'" & CType(Data, Guid).ToString("D") & "'"
                    End If
                Else
                    Data = Replace(Data, Chr(146), "'")
                    Return "'" & Replace(Data, "'", "''") & "'"
                End If
            Case Else
                ' Only numbers outside the DBType members reach here, and they produce an empty
                ' string.
                Return ""
        End Select

    End Function

    ' Converts numeric data to a plain invariant-culture SQL number literal
    Private Function _FormatSQLNumber(ByVal Data As Object) As String

        ' Decimal is tried first, so most values print exactly with a period as the separator
        ' whatever the current culture. For example, the Double 12.5 prints as 12.5 even where the
        ' culture uses a comma.
        Try
            Return CDec(Data).ToString(Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try

        ' Values outside the Decimal range, such as 1E+30, make CDec fail and fall back to Double,
        ' printed with the round-trip R format. NaN and infinities, which also fail CDec, become
        ' NULL.
        Dim dblData As Double = CDbl(Data)
        If Double.IsNaN(dblData) OrElse Double.IsInfinity(dblData) Then Return "NULL"
        Return dblData.ToString("R", Globalization.CultureInfo.InvariantCulture)

    End Function


#End Region

#Region "SQL Connection Functions"
    ''' <summary>
    ''' Builds an input parameter; the (name, value) constructor already stores Value, and it is
    ''' assigned again explicitly. To send SQL NULL, pass DBNull.Value, for example through StrNZ.
    ''' </summary>
    Friend Function SPI(ByVal Name As String, ByVal Value As Object) As SqlParameter
        SPI = New SqlParameter(Name, Value)
        SPI.Value = Value
        SPI.Direction = ParameterDirection.Input

    End Function

    ''' <summary>
    ''' Output parameter seeded with an initial value; after execution its Value holds what the
    ''' procedure returned.
    ''' </summary>
    Friend Function SPO(ByVal Name As String, ByVal Value As Object) As SqlParameter
        SPO = New SqlParameter(Name, Value)
        SPO.Value = Value
        SPO.Direction = ParameterDirection.Output

    End Function

    ''' <summary>
    ''' Output parameter typed by SqlDbType. NVarChar gets Size -1, which means nvarchar(max), so
    ''' returned text is not cut short. Passing a SqlDbType member selects this overload over the
    ''' value-based one.
    ''' </summary>
    Friend Function SPO(ByVal Name As String, ByVal DBT As SqlDbType) As SqlParameter
        SPO = New SqlParameter(Name, DBT)
        If SPO.SqlDbType = SqlDbType.NVarChar Then SPO.Size = -1
        SPO.Direction = ParameterDirection.Output

    End Function

    ''' <summary>
    ''' Input-output parameter: Value is sent to the procedure, and any change the procedure makes
    ''' is readable from the same object afterwards.
    ''' </summary>
    Friend Function SPIO(ByVal Name As String, ByVal Value As Object) As SqlParameter
        SPIO = New SqlParameter(Name, Value)
        SPIO.Value = Value
        SPIO.Direction = ParameterDirection.InputOutput

    End Function

    'DB related
    Friend Function GetSQLCnn() As SqlConnection
        ' Returns an unopened connection on ConnStr; the caller opens, closes and disposes it.
        Return GetSQLCnnCustom(ConnStr)
    End Function

    Friend Function GetNextNo(ByVal Key As String, ByVal Tbl As String,
                              Optional Cond As String = "",
                              Optional TimeoutSecs As Integer = 240) As Integer
        ' Same contract as GetNextNoCustom on ConnStr: the next number, or -1 when the lookup
        ' fails.
        Return GetNextNoCustom(Key, Tbl, Cond, ConnStr, TimeoutSecs)
    End Function

    Friend Function ExecSQLNonQuery(ByVal strSQL As String,
                                    Optional TimeoutSecs As Integer = 240,
                                    Optional DoNotLogError As Boolean = False,
                                    Optional ByRef SQLErrMsg As String = "") As Integer

        ' Rows affected, or -1 with SQLErrMsg set on failure, against ConnStr.
        Return ExecSQLNonQueryCustom(strSQL, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLScalar(ByVal strSQL As String,
                                  Optional TimeoutSecs As Integer = 240,
                                  Optional DoNotLogError As Boolean = False,
                                  Optional ByRef SQLErrMsg As String = "") As Object

        ' Returns the first column of the first row, or Nothing on failure, with SQLErrMsg telling
        ' the two apart.
        Return ExecSQLScalarCustom(strSQL, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLDR(ByVal strSQL As String, ByRef DT As DataTable,
                              Optional TimeoutSecs As Integer = 240,
                              Optional DoNotLogError As Boolean = False,
                              Optional ByRef SQLErrMsg As String = "") As Integer

        ' Fills DT and returns the row count, or -1 on failure; a Nothing DT comes back as a new
        ' table.
        Return ExecSQLDRCustom(strSQL, DT, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLDR(ByVal strSQL As String, ByRef DS As DataSet,
                              Optional TimeoutSecs As Integer = 240,
                              Optional DoNotLogError As Boolean = False,
                              Optional ByRef SQLErrMsg As String = "") As Integer

        Return ExecSQLDRCustom(strSQL, DS, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLSPNonQuery(ByVal SPName As String, ByRef SQLParams() As SqlParameter,
                                      Optional TimeoutSecs As Integer = 240,
                                      Optional DoNotLogError As Boolean = False,
                                      Optional ByRef SQLErrMsg As String = "") As Integer

        ' Runs a stored procedure by name on ConnStr; output values are read from the same
        ' SqlParameter objects afterwards.
        Return ExecSQLSPNonQueryCustom(SPName, SQLParams, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLSPDR(ByVal SPName As String, ByRef SQLParams() As SqlParameter, ByRef DT As DataTable,
                                Optional TimeoutSecs As Integer = 240,
                                Optional DoNotLogError As Boolean = False,
                                Optional ByRef SQLErrMsg As String = "") As Integer

        Return ExecSQLSPDRCustom(SPName, SQLParams, DT, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLBulkCopy(ByRef SourceDT As DataTable, ByVal DestTableName As String,
                                    ByVal SrcCol() As String, ByVal DestCol() As String,
                                    Optional DoNotLogError As Boolean = False,
                                    Optional ByRef SQLErrMsg As String = "") As Integer
        ' Copies SourceDT into DestTableName on ConnStr and returns the source row count, or -1.
        Return ExecSQLBulkCopyCustom(SourceDT, DestTableName, SrcCol, DestCol, ConnStr, DoNotLogError, SQLErrMsg)
    End Function

    'DB related - Services
    Friend Function GetNextNoSvc(ByVal Key As String, ByVal Tbl As String,
                                 Optional Cond As String = "",
                                 Optional TimeoutSecs As Integer = 240) As Integer

        ' Looks up the connection string with the _Services suffix on every call. These variants
        ' take no SQLErrMsg, so failures show only through the return value and the log.
        Return GetNextNoCustom(Key, Tbl, Cond, System.Configuration.ConfigurationManager.ConnectionStrings(
                               "BizSense_Services").ConnectionString, TimeoutSecs)
    End Function

    Friend Function ExecSQLNonQuerySvc(ByVal strSQL As String,
                                       Optional TimeoutSecs As Integer = 240,
                                       Optional DoNotLogError As Boolean = False) As Integer

        Return ExecSQLNonQueryCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings(
                                     "BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    Friend Function ExecSQLScalarSvc(ByVal strSQL As String,
                                     Optional TimeoutSecs As Integer = 240,
                                     Optional DoNotLogError As Boolean = False) As Object

        Return ExecSQLScalarCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings(
                                   "BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    Friend Function ExecSQLDRSvc(ByVal strSQL As String, ByRef DT As DataTable,
                                 Optional TimeoutSecs As Integer = 240,
                                 Optional DoNotLogError As Boolean = False) As Integer

        Return ExecSQLDRCustom(strSQL, DT, System.Configuration.ConfigurationManager.ConnectionStrings(
                               "BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    Friend Function ExecSQLDRSvc(ByVal strSQL As String, ByRef DS As DataSet,
                                 Optional TimeoutSecs As Integer = 240,
                                 Optional DoNotLogError As Boolean = False) As Integer

        Return ExecSQLDRCustom(strSQL, DS, System.Configuration.ConfigurationManager.ConnectionStrings(
                               "BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    'DB related - BizFlow
    Friend Function GetNextNoWF(ByVal Key As String, ByVal Tbl As String,
                                Optional Cond As String = "",
                                Optional TimeoutSecs As Integer = 240) As Integer

        ' Same as the Services variants, but uses the connection string with the _WF suffix, again
        ' looked up on every call and without a SQLErrMsg parameter.
        Return GetNextNoCustom(Key, Tbl, Cond,
                               System.Configuration.ConfigurationManager.ConnectionStrings(
                               "BizSense_WF").ConnectionString, TimeoutSecs)
    End Function

    Friend Function ExecSQLNonQueryWF(ByVal strSQL As String,
                                      Optional TimeoutSecs As Integer = 240,
                                      Optional DoNotLogError As Boolean = False) As Integer

        Return ExecSQLNonQueryCustom(strSQL,
                                     System.Configuration.ConfigurationManager.ConnectionStrings(
                                     "BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    Friend Function ExecSQLScalarWF(ByVal strSQL As String,
                                    Optional TimeoutSecs As Integer = 240,
                                    Optional DoNotLogError As Boolean = False) As Object

        Return ExecSQLScalarCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings(
                                   "BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    Friend Function ExecSQLDRWF(ByVal strSQL As String, ByRef DT As DataTable,
                                Optional TimeoutSecs As Integer = 240,
                                Optional DoNotLogError As Boolean = False) As Integer

        Return ExecSQLDRCustom(strSQL, DT, System.Configuration.ConfigurationManager.ConnectionStrings(
                               "BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    Friend Function ExecSQLDRWF(ByVal strSQL As String, ByRef DS As DataSet,
                                Optional TimeoutSecs As Integer = 240,
                                Optional DoNotLogError As Boolean = False) As Integer

        Return ExecSQLDRCustom(strSQL, DS, System.Configuration.ConfigurationManager.ConnectionStrings(
                               "BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError)
    End Function

    'DB related - ***Custom***
    Friend Function GetSQLCnnCustom(ByVal DataConnStr As String) As SqlConnection
        ' The connection is returned closed; opening and disposing it is up to the caller.
        GetSQLCnnCustom = New SqlConnection(DataConnStr)

    End Function

    Friend Function GetNextNoCustom(ByVal Key As String, ByVal Tbl As String, ByVal Cond As String,
                                    ByVal DataConnStr As String,
                                    Optional TimeoutSecs As Integer = 240) As Integer

        'Use Carefully. May lead to Dead Locks.
        On Error Resume Next
        Dim NextNo As Integer, sqlStr As String

        ' Cond is inserted verbatim between the table and ORDER BY, so it must be a full clause
        ' such as WHERE yr=2, or empty; Key and Tbl are also used as given.
        sqlStr = "SELECT TOP 1 " & Key & " FROM " & Tbl & " " & Cond & " ORDER BY " & Key & " DESC"

        NextNo = 1

        Dim sqlErr As String = ""
        ' Example: if the highest Key is 41, the result is 42. An empty table or a NULL top value
        ' gives NZInt 0 and so 1, and a value beyond Integer range also makes NZInt fall back to
        ' 0.
        NextNo = NZInt(ExecSQLScalarCustom(sqlStr, DataConnStr, TimeoutSecs, False, sqlErr), 0) + 1
        If Len(sqlErr) > 0 Then NextNo = -1 'a failed look-up gives -1, as the other calls here do

        GetNextNoCustom = NextNo


    End Function

    Friend Function ExecSQLNonQueryCustom(ByVal strSQL As String, ByVal DataConnStr As String,
                                          Optional TimeoutSecs As Integer = 240,
                                          Optional DoNotLogError As Boolean = False,
                                          Optional ByRef SQLErrMsg As String = "") As Integer


        Dim cmd As SqlCommand, Cnn As SqlConnection = Nothing
        ' SQLErrMsg is cleared first, so an empty message after the call means success. This
        ' matters because ExecuteNonQuery itself returns -1 when the statement reports no row
        ' counts, for example under SET NOCOUNT ON, and that matches the failure value.
        SQLErrMsg = ""
        Try
            Cnn = New SqlConnection(DataConnStr)
            cmd = New SqlCommand(strSQL, Cnn)
            cmd.CommandTimeout = TimeoutSecs

            Cnn.Open()
            ExecSQLNonQueryCustom = cmd.ExecuteNonQuery()
        Catch sqlerr As SqlException
            ExecSQLNonQueryCustom = -1
            SQLErrMsg = "ExecSQLNonQueryCustom Err LineNo: " & sqlerr.LineNumber & " ErrNo/Msg: " & sqlerr.Number & " / " & sqlerr.Message
            If Not DoNotLogError Then
                ' Error number -2 is the SqlClient timeout; in this function only timeouts are
                ' logged with both trailing ModuleLog flags set to True.
                If sqlerr.Number = -2 Then
                    ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, True, True)
                Else
                    ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
                End If
            End If
        Catch e As Exception
            ExecSQLNonQueryCustom = -1
            ' Errors other than SqlException, such as an invalid connection string, report only
            ' the message, with no line number.
            SQLErrMsg = "ExecSQLNonQueryCustom Err ErrMsg: " & e.Message
            If Not DoNotLogError Then
                ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
            End If
        Finally
            ' The connection is closed in Finally on both the success and the error path, so each
            ' call opens and releases its own connection.
            Cnn.Close() : cmd = Nothing : Cnn = Nothing
        End Try
    End Function

    Friend Function ExecSQLScalarCustom(ByVal strSQL As String, ByVal DataConnStr As String,
                                        Optional TimeoutSecs As Integer = 240,
                                        Optional DoNotLogError As Boolean = False,
                                        Optional ByRef SQLErrMsg As String = "") As Object

        Dim cmd As SqlCommand, Cnn As SqlConnection = Nothing
        SQLErrMsg = ""
        Try
            Cnn = New SqlConnection(DataConnStr)
            cmd = New SqlCommand(strSQL, Cnn)
            cmd.CommandTimeout = TimeoutSecs

            Cnn.Open()
            ' ExecuteScalar gives the first column of the first row, Nothing when no rows come
            ' back, and DBNull.Value for a NULL cell; NZ helpers such as NZInt treat both alike.
            ExecSQLScalarCustom = cmd.ExecuteScalar()
        Catch sqlerr As SqlException
            ' Failure also returns Nothing, so only SQLErrMsg tells a failure apart from an empty
            ' result.
            ExecSQLScalarCustom = Nothing
            SQLErrMsg = "ExecSQLScalarCustom Err LineNo: " & sqlerr.LineNumber & " ErrNo/Msg: " & sqlerr.Number & " / " & sqlerr.Message
            If Not DoNotLogError Then
                If sqlerr.Number = -2 Then
                    ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, True, True)
                Else
                    ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
                End If
            End If
        Catch e As Exception
            ExecSQLScalarCustom = Nothing
            SQLErrMsg = "ExecSQLScalarCustom Err ErrMsg: " & e.Message
            If Not DoNotLogError Then
                ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
            End If
        Finally
            Cnn.Close() : cmd = Nothing : Cnn = Nothing
        End Try
    End Function

    Friend Function ExecSQLDRCustom(ByVal strSQL As String, ByRef DT As DataTable, ByVal DataConnStr As String,
                                    Optional TimeoutSecs As Integer = 240,
                                    Optional DoNotLogError As Boolean = False,
                                    Optional ByRef SQLErrMsg As String = "") As Integer

        ' Uses VB's On Error style: any error jumps to L1, which sets -1 and the message and logs
        ' unless told not to, then resumes at L0 to clear the error and return.
        On Error GoTo L1
        SQLErrMsg = ""

        Dim DA As SqlDataAdapter
        DA = New SqlDataAdapter(strSQL, DataConnStr)
        DA.SelectCommand.CommandTimeout = TimeoutSecs ' set to specified timeout value otherwise Default 30 secs

        ' A Nothing table is replaced by a new one through ByRef, so callers may pass Nothing; an
        ' existing table keeps its rows, and Fill adds to them.
        If DT Is Nothing Then DT = New DataTable
        ' Fill opens and closes its own connection from the connection string and returns the
        ' number of rows added, which is 0 for an empty result.
        ExecSQLDRCustom = DA.Fill(DT)

L0:
        DA = Nothing
        Exit Function
L1:     ExecSQLDRCustom = -1
        ' Err.Number and Err.Description describe the exception that caused the jump, and
        ' Err.GetException below yields the exception itself for the timeout test.
        SQLErrMsg = "ExecSQLDRCustom (DataTable) Err ErrNo/Msg: " & Err.Number & " / " & Err.Description
        If DoNotLogError Then Resume L0

        ' Timeouts (SqlException number -2) are logged with both trailing flags True; every other
        ' error is logged with both False.
        If TypeOf Err.GetException() Is SqlException AndAlso CType(Err.GetException(), SqlException).Number = -2 Then
            ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, True, True)
        Else
            ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
        End If

        Resume L0
    End Function

    Friend Function ExecSQLDRCustom(ByVal strSQL As String, ByRef DS As DataSet, ByVal DataConnStr As String,
                                    Optional TimeoutSecs As Integer = 240,
                                    Optional DoNotLogError As Boolean = False,
                                    Optional ByRef SQLErrMsg As String = "") As Integer

        On Error GoTo L1
        SQLErrMsg = ""
        Dim DA As SqlDataAdapter
        DA = New SqlDataAdapter(strSQL, DataConnStr)
        DA.SelectCommand.CommandTimeout = TimeoutSecs ' set to specified timeout value otherwise Default 30 secs

        If DS Is Nothing Then DS = New DataSet
        ' Each result set of a multi-statement batch lands in its own table of DS.
        ExecSQLDRCustom = DA.Fill(DS)


L0:
        DA = Nothing
        Exit Function
L1:     ExecSQLDRCustom = -1
        SQLErrMsg = "ExecSQLDRCustom (DataSet) Err ErrNo/Msg: " & Err.Number & " / " & Err.Description
        If DoNotLogError Then Resume L0

        If TypeOf Err.GetException() Is SqlException AndAlso CType(Err.GetException(), SqlException).Number = -2 Then
            ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, True, True)
        Else
            ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
        End If

        Resume L0
    End Function

    Friend Function ExecSQLSPNonQueryCustom(ByVal SPName As String,
                                            ByRef SQLParams() As SqlParameter, ByVal DataConnStr As String,
                                            Optional TimeoutSecs As Integer = 240,
                                            Optional DoNotLogError As Boolean = False,
                                            Optional ByRef SQLErrMsg As String = "") As Integer

        Dim cmd As SqlCommand, Cnn As SqlConnection = Nothing
        SQLErrMsg = ""
        Try
            Cnn = New SqlConnection(DataConnStr)
            cmd = New SqlCommand(SPName, Cnn)
            cmd.CommandTimeout = TimeoutSecs
            ' With CommandType StoredProcedure, SPName is only the procedure name, and arguments
            ' travel solely through SQLParams.
            cmd.CommandType = CommandType.StoredProcedure
            ' The parameter objects are attached to this command, so output and input-output
            ' values can be read from the same SqlParameter objects in the caller's array after
            ' the call returns.
            cmd.Parameters.AddRange(SQLParams)

            Cnn.Open()
            ' For a procedure, ExecuteNonQuery returns the rows affected by its statements, or -1
            ' when none of them report counts.
            ExecSQLSPNonQueryCustom = cmd.ExecuteNonQuery

        Catch sqlerr As SqlException
            ExecSQLSPNonQueryCustom = -1
            SQLErrMsg = "ExecSQLSPNonQueryCustom Err LineNo: " & sqlerr.LineNumber & " ErrNo/Msg: " & sqlerr.Number & " / " & sqlerr.Message
            If Not DoNotLogError Then
                If sqlerr.Number = -2 Then
                    ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, SeverityLvl.ErrorNotify, True, True)
                Else
                    ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, SeverityLvl.ErrorNotify, False, False)
                End If
            End If
        Catch e As Exception
            ExecSQLSPNonQueryCustom = -1
            SQLErrMsg = "ExecSQLSPNonQueryCustom Err ErrMsg: " & e.Message
            If Not DoNotLogError Then
                ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, SeverityLvl.ErrorNotify, False, False)
            End If
        Finally
            Cnn.Close() : cmd = Nothing : Cnn = Nothing
        End Try


    End Function

    Friend Function ExecSQLSPDRCustom(ByVal SPName As String,
                                      ByRef SQLParams() As SqlParameter, ByRef DT As DataTable,
                                      ByVal DataConnStr As String,
                                      Optional TimeoutSecs As Integer = 240,
                                      Optional DoNotLogError As Boolean = False,
                                      Optional ByRef SQLErrMsg As String = "") As Integer

        Dim DA As SqlDataAdapter,
            cmd As SqlCommand, Cnn As SqlConnection = Nothing
        SQLErrMsg = ""
        Try
            Cnn = New SqlConnection(DataConnStr)
            cmd = New SqlCommand(SPName, Cnn)
            cmd.CommandTimeout = TimeoutSecs ' set to specified timeout value otherwise Default 30 secs
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddRange(SQLParams)

            DA = New SqlDataAdapter()
            DA.SelectCommand = cmd
            If DT Is Nothing Then DT = New DataTable

            ' The connection is opened before Fill, and Fill leaves an already open connection
            ' open, so the Finally block is what closes it.
            Cnn.Open()
            ExecSQLSPDRCustom = DA.Fill(DT)

        Catch sqlerr As SqlException
            ExecSQLSPDRCustom = -1
            SQLErrMsg = "ExecSQLSPDRCustom Err LineNo: " & sqlerr.LineNumber & " ErrNo/Msg: " & sqlerr.Number & " / " & sqlerr.Message
            If Not DoNotLogError Then
                If sqlerr.Number = -2 Then
                    ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, SeverityLvl.ErrorNotify, True, True)
                Else
                    ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, SeverityLvl.ErrorNotify, False, False)
                End If
            End If
        Catch e As Exception
            ExecSQLSPDRCustom = -1
            SQLErrMsg = "ExecSQLSPDRCustom Err ErrMsg: " & e.Message
            If Not DoNotLogError Then
                ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, SeverityLvl.ErrorNotify, False, False)
            End If
        Finally
            Cnn.Close() : cmd = Nothing : Cnn = Nothing : DA = Nothing
        End Try

    End Function

    Friend Function ExecSQLBulkCopyCustom(ByRef SourceDT As DataTable, ByVal DestTableName As String,
                                          ByVal SrcCol() As String, ByVal DestCol() As String,
                                          ByVal DestDataConnStr As String,
                                          Optional DoNotLogError As Boolean = False,
                                          Optional ByRef SQLErrMsg As String = "") As Integer
        'SrcCol and DestCol are string arrays of matching source and destination column names
        Dim cmd As SqlBulkCopy, Cnn As SqlConnection, i As Integer
        ' Starts at 0 with an empty message: success sets the row count, and either catch sets -1.
        ExecSQLBulkCopyCustom = 0 : SQLErrMsg = ""
        Cnn = Nothing : cmd = Nothing
        Try
            Cnn = New SqlConnection(DestDataConnStr)
            ' The connection is opened before SqlBulkCopy is created on it; no timeout is set, so
            ' the SqlBulkCopy default of 30 seconds applies.
            Cnn.Open()

            cmd = New SqlBulkCopy(Cnn)
            cmd.DestinationTableName = DestTableName

            If SrcCol IsNot Nothing Then
                ' SrcCol(i) maps to DestCol(i) by position, so DestCol must be at least as long as
                ' SrcCol, or the index error lands in the generic catch and the call returns -1.
                ' With SrcCol Nothing, no mappings are added and columns are matched by ordinal.
                For i = LBound(SrcCol) To UBound(SrcCol)
                    cmd.ColumnMappings.Add(SrcCol(i), DestCol(i))
                Next i
            End If

            cmd.WriteToServer(SourceDT)
            ' The result is the number of rows in SourceDT, not a count reported by the server.
            ExecSQLBulkCopyCustom = SourceDT.Rows.Count

        Catch sqlerr As SqlException
            SQLErrMsg = "ExecSQLBulkCopyCustom Err LineNo: " & sqlerr.LineNumber & " ErrNo/Msg: " & sqlerr.Number & " / " & sqlerr.Message
            If Not DoNotLogError Then
                If sqlerr.Number = -2 Then
                    ModuleLog(SQLErrMsg & vbCrLf & "   DestTableName: " & DestTableName, SeverityLvl.ErrorNotify, True, True)
                Else
                    ModuleLog(SQLErrMsg & vbCrLf & "   DestTableName: " & DestTableName, SeverityLvl.ErrorNotify, False, False)
                End If
            End If
            ExecSQLBulkCopyCustom = -1
        Catch e As Exception
            SQLErrMsg = "ExecSQLBulkCopyCustom Err ErrMsg: " & e.Message
            If Not DoNotLogError Then
                ModuleLog(SQLErrMsg & vbCrLf & "   DestTableName: " & DestTableName, SeverityLvl.ErrorNotify, False, False)
            End If
            ExecSQLBulkCopyCustom = -1

        Finally
            If cmd IsNot Nothing Then cmd.Close()
            Cnn.Close() : cmd = Nothing : Cnn = Nothing
        End Try


    End Function
#End Region

#Region "Sanitizing SQL Data"
    ''' <summary>
    ''' Rejects rather than repairs: a query that contains a comment marker comes back empty, so
    ''' SELECT a FROM t --x returns an empty string and the populate routines skip that list; any
    ''' other text is returned unchanged.
    ''' </summary>
    Friend Function CheckSanitizeSelectSQL(ByVal SelectSQL As String) As String
        If SelectSQL Is Nothing Then Return ""
        If InStr(SelectSQL, "--") > 0 Then Return "" ' SQL-comment
        If InStr(SelectSQL, "/*") > 0 Then Return "" ' SQL-comment
        If InStr(SelectSQL, "*/") > 0 Then Return "" ' SQL-comment-end
        Return SelectSQL
    End Function

    ' Validates a field name and returns it in bracket notation, with an optional table prefix
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Friend Function CheckSanitizeField(ByVal Fieldname As String,
                                       Optional AllowFieldPrefix As Boolean = False) As String

        ' A missing or empty name returns an empty string, which callers treat as no field.
        If Fieldname Is Nothing OrElse Len(Fieldname) = 0 Then Return ""

        ' Forbidden sequences raise error 10001 instead of being removed, so the error propagates
        ' out through the SQL builder that called this.
        If InStr(Fieldname, "--") > 0 Then Err.Raise(10001, Description:="Illegal character in Fieldname") ' SQL-comment
        If InStr(Fieldname, ";") > 0 Then Err.Raise(10001, Description:="Illegal character in Fieldname")
        If InStr(Fieldname, "/*") > 0 Then Err.Raise(10001, Description:="Illegal character in Fieldname") ' SQL-comment
        If InStr(Fieldname, "*\") > 0 Then Err.Raise(10001, Description:="Illegal character in Fieldname")
        If InStr(Fieldname, "|") > 0 Then Err.Raise(10001, Description:="Illegal character in Fieldname") ' our Insert | delimiter

        Dim fieldComps() As String
        ' A name already in [a].[b] form is split at the ].[ boundary after its brackets are
        ' stripped, so dots inside a bracketed part survive: [my.tbl].[amt] becomes
        ' [my.tbl].[amt]. Any other name has its brackets removed and is split at dots.
        If InStr(Fieldname, "].[") > 0 Then
            Fieldname = Replace(Fieldname, "].[", "|")
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            fieldComps = Split(Fieldname, "|")
        Else
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            fieldComps = Split(Fieldname, ".")
        End If

        ' Example: t.amt gives [t].[amt] when AllowFieldPrefix is True and [amt] when it is False,
        ' and a single name such as amt gives [amt] either way. With a prefix, the result is built
        ' from the first two parts.
        If UBound(fieldComps) = 0 Or Not AllowFieldPrefix Then
            Return "[" & fieldComps(UBound(fieldComps)) & "]"
        Else
            Return "[" & fieldComps(0) & "].[" & fieldComps(1) & "]"
        End If

    End Function

    ' Removes reserved characters from the given field name that could be used
    '  in a code injection attempt, optionally adding bracket notation.
    Friend Function SanitizeField(ByVal Fieldname As String,
                                Optional ByVal MaxLength As Integer = 30,
                                Optional AddFieldBracketing As Boolean = True) As String
        On Error Resume Next

        If Fieldname Is Nothing OrElse Len(Fieldname) = 0 Then Return ""

        ' Unlike CheckSanitizeField, this removes the listed sequences and never raises, so a--b
        ' becomes ab.
        Fieldname = Replace(Fieldname, "'", "")
        Fieldname = Replace(Fieldname, ";", "")
        Fieldname = Replace(Fieldname, "/*", "") ' SQL-comment
        Fieldname = Replace(Fieldname, "*\", "")
        Fieldname = Replace(Fieldname, "|", "") ' our Insert | delimiter
        Fieldname = Replace(Fieldname, "--", "") ' SQL-comment

        ' With bracketing, existing brackets are stripped and the name is cut to MaxLength before
        ' the brackets are added, so the result can be MaxLength + 2 characters long; a MaxLength
        ' of 0 or less disables the cut. A dotted name such as t.amt stays one bracketed token,
        ' [t.amt].
        If AddFieldBracketing Then
            Fieldname = Replace(Fieldname, "[", "")
            Fieldname = Replace(Fieldname, "]", "")
            If MaxLength > 0 Then Fieldname = Left(Fieldname, MaxLength)
            Return "[" & Fieldname & "]"
        Else
            If MaxLength > 0 Then Fieldname = Left(Fieldname, MaxLength)
            Return Fieldname
        End If

    End Function

    ' Keeps only letters A-Z, digits, underscores and hyphens
    Friend Function OnlyAlphaNum(ByVal InputStr As String) As String
        ' Anything outside ASCII letters, digits, underscore and hyphen is removed, so Bldg #12-A
        ' becomes Bldg12-A and accented letters are dropped. A Nothing input raises
        ' ArgumentNullException from Regex.Replace.
        Return Text.RegularExpressions.Regex.Replace(InputStr, "[^a-zA-Z0-9_\-]", "")
    End Function

#End Region

#Region "NZ Functions"
    'Checks if the value passed has a legitimate non-empty value. If not, returns DBNull
    Friend Function StrNZ(ByVal Value As String) As Object
        On Error Resume Next
        ' Len of Nothing is 0, so both Nothing and an empty string map to DBNull.Value, which
        ' suits SqlParameter values built with SPI.
        If Len(Value) = 0 Then StrNZ = DBNull.Value : Exit Function

        StrNZ = Value
    End Function

    'Checks if the value passed has a legitimate non-zero, non empty value. If not, returns default value DefaultStr
    Friend Function NZStr(ByVal Value As Object, Optional ByVal DefaultStr As String = "") As String
        On Error Resume Next
        ' The default is set first, so DBNull, Nothing or a failed CStr conversion all return
        ' DefaultStr; a zero value is still converted, and 0 gives "0".
        NZStr = DefaultStr
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        NZStr = CStr(Value)
    End Function

    Friend Function NZInt(ByVal Value As Object, Optional ByVal DefaultInt As Integer = 0) As Integer
        On Error Resume Next
        NZInt = DefaultInt
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        ' CInt rounds halves to the nearest even number, so 2.5 gives 2 and 3.5 gives 4;
        ' non-numeric text or a value beyond Integer range leaves DefaultInt.
        NZInt = CInt(Value)
    End Function

    'Checks if the value passed has a legitimate non-zero, non empty value. If not, returns default value of zero        
    Friend Function NZByte(ByVal Value As Object, Optional ByVal DefaultByte As Byte = 0) As Byte
        On Error Resume Next
        NZByte = DefaultByte
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        ' Values outside 0 to 255, such as 300 or -1, fail the conversion and return DefaultByte.
        NZByte = CByte(Value)
    End Function

    'Checks if the value passed has a legitimate non-zero, non empty value. If not, returns default value of zero
    Friend Function NZSng(ByVal Value As Object, Optional ByVal DefaultSng As Single = 0) As Single
        On Error Resume Next
        NZSng = DefaultSng
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        ' Single keeps about seven significant digits, so a wider value converts with lost
        ' precision rather than failing.
        NZSng = CSng(Value)
    End Function

    'Checks if the value passed has a legitimate non-zero, non empty value. If not, returns default value of zero
    Friend Function NZDbl(ByVal Value As Object, Optional ByVal DefaultDbl As Double = 0) As Double
        On Error Resume Next
        NZDbl = DefaultDbl
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        ' Text is parsed with the current culture, and text that is not a number leaves
        ' DefaultDbl.
        NZDbl = CDbl(Value)
    End Function

    'Checks if the value passed has a legitimate non-zero, non empty value. If not, returns default value of zero
    Friend Function NZDec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        On Error Resume Next
        NZDec = DefaultValue
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        ' Values beyond the Decimal range, or non-numeric text, fail the conversion and return
        ' DefaultValue.
        NZDec = CDec(Value)
    End Function

    'Checks if the value passed has a legitimate non empty value. If not, returns DefaultDate
    Friend Function NZDate(ByVal Value As Object, ByVal DefaultDate As Date) As Date
        On Error Resume Next
        ' DefaultDate has no default, so each caller states what an absent date becomes; text that
        ' cannot be read as a date returns it too.
        NZDate = DefaultDate
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        NZDate = CDate(Value)
    End Function

    'Checks if the value passed has a legitimate non-zero, non empty value. If not, returns default boolean specified
    Friend Function NZBool(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
        On Error Resume Next
        NZBool = DefaultValue
        If IsDBNull(Value) Then Exit Function
        If Value Is Nothing Then Exit Function

        ' CBool treats any non-zero number as True and accepts the text True or False; other text,
        ' such as yes, fails and returns DefaultValue.
        NZBool = CBool(Value)
    End Function

    'Checks if the value passed has a legitimate non empty value. If not, returns DefaultValue
    Friend Function NZGuid(ByVal Value As Object, Optional ByVal DefaultValue As Guid = Nothing) As Guid
        On Error GoTo L0
        If Not IsDBNull(Value) AndAlso Value IsNot Nothing Then
            ' Only a boxed Guid converts. A GUID written as text fails the cast and, like DBNull
            ' and Nothing, returns DefaultValue, which is Guid.Empty when omitted.
            Return CType(Value, Guid)
        End If
L0:     Return DefaultValue
    End Function

#End Region

End Module
