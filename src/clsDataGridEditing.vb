' Drives in-place add, edit, update, delete, sorting and paging for a DataGrid whose query and
' stored-procedure name the page supplies through strSelect and str_sp_Name. State that must
' survive postbacks lives in ViewState: the sort direction, current page, edit row index and
' adding-new flag. The isEditing field blocks paging, editing and adding later in the same request
' once CheckIsEditing finds an unsaved edit. AddNew appends a blank row and opens it,
' populateSerialNumber then swaps the account label for a combo, and the update handlers send a
' row whose id is -1 to call type 2 and any other id to call type 3. Each handler that changes
' rows ends in viewGrid, which re-runs the query and rebinds, and messages for the page are left
' in str_warn.
Imports CommonFiles
Imports System
Imports System.Data
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Class clsDataGridEditing

    Inherits MasterPopulate

    ''' <summary>
    ''' Set True by CheckIsEditing when an edit is open and another command arrives; Change_Page,
    ''' doEdit and AddNew then do nothing for that request.
    ''' </summary>
    Private isEditing As Boolean = False

    Private _finyrid As Integer
    Public Property finyrid() As Integer
        Get
            Return _finyrid
        End Get
        Set(ByVal Value As Integer)
            _finyrid = Value
        End Set
    End Property

    Private _dgrid As DataGrid
    Public Property dgrid() As DataGrid
        Get
            If _dgrid IsNot Nothing Then
                Return _dgrid
            End If
        End Get
        Set(ByVal Value As DataGrid)
            _dgrid = Value
        End Set
    End Property

    Private _str_warn As String
    Public ReadOnly Property str_warn() As String
        Get
            Return _str_warn
        End Get
    End Property

    ''' <summary>
    ''' Base SELECT; viewGrid and AddNew append the stored sort word ("asc" or "desc", or nothing
    ''' before the first sort), so the text must end where such a word is valid.
    ''' </summary>
    Private _strSelect As String
    Public WriteOnly Property strSelect() As String
        Set(ByVal Value As String)
            _strSelect = Value
        End Set
    End Property

    ''' <summary>
    ''' Names the procedure that fills the account combo with call type 1, and lets doDelete pick
    ''' which delete call to run.
    ''' </summary>
    Private _str_sp_Name As String
    Public WriteOnly Property str_sp_Name() As String
        Set(ByVal Value As String)
            _str_sp_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept in ViewState so the flag outlives the postback between AddNew and the later update or
    ''' cancel; when nothing is stored it reads as False.
    ''' </summary>
    Public Property AddingNew() As Boolean
        Get
            Dim o As Object = ViewState.Item("AddingNew")
            If o Is Nothing Then
                Return False
            Else
                Return Convert.ToBoolean(o)
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AddingNew") = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns the row count after rebinding, or -1 with a warning when the query is empty; when
    ''' strSelect is empty or an exception is caught it returns 0, the Integer default.
    ''' </summary>
    Public Function viewGrid() As Integer
        Try

            If _strSelect <> "" Then
                Dim dtset As DataSet
                Dim strQuery As String = _strSelect & " " & ViewState("sortgrid")
                dtset = RunSQLReturnDS(strQuery)
                If dtset.Tables(0).Rows.Count > 0 Then
                    ' Restores the page that Change_Page saved, so a rebind after edit or delete
                    ' stays on the same page.
                    _dgrid.CurrentPageIndex = checkNull_Int(ViewState("DORROVIA.OACS.ADMIN.SALE.PAGENO"))
                    _dgrid.DataSource = dtset.Tables(0).DefaultView
                    Me.ResetPageIndex(_dgrid, dtset.Tables(0).DefaultView)
                    _dgrid.DataBind()
                    _dgrid.Columns(2).Visible = False
                    dtset.Dispose()
                    Return dtset.Tables(0).Rows.Count
                Else
                    ' With no rows, page 0 is forced so a page index left over from earlier does
                    ' not exceed the empty grid's page count when binding.
                    _dgrid.CurrentPageIndex = 0
                    _dgrid.DataSource = dtset.Tables(0).DefaultView
                    _dgrid.DataBind()
                    dtset.Dispose()
                    dtset = Nothing
                    _str_warn = "No record found..."
                    Return -1
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At viewGrid...." & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' ItemDataBound-style handler: writes a 1-based serial into the first cell of each non-header,
    ''' non-footer row, and on the row being edited chooses between the account label and combo.
    ''' </summary>
    Public Sub populateSerialNumber(ByVal sender As Object, ByVal objargs As DataGridItemEventArgs)

        Try
            If Not (objargs.Item.ItemType = ListItemType.Header) And Not (objargs.Item.ItemType = ListItemType.Footer) Then
                ' DataSetIndex counts across pages, so with page size 10 the first row of the
                ' second page shows 11.
                objargs.Item.Cells(0).Text = objargs.Item.DataSetIndex + 1
                ' Matches against the edit index saved in ViewState, not the grid's EditItemIndex,
                ' so the stored value must be kept in step by every handler.
                If (objargs.Item.ItemIndex = ViewState("DORROVIA.OACS.ADMIN.SALE.EDITINDEX")) And Not (ViewState("DORROVIA.OACS.ADMIN.SALE.EDITINDEX") = Nothing) And Not (ViewState("DORROVIA.OACS.ADMIN.SALE.EDITINDEX") = -1) Then
                    Dim cmbPartyName As DropDownList = objargs.Item.FindControl("cmbACCName")
                    Dim lblPartyName As Label = objargs.Item.FindControl("lblACCName")
                    If (Not cmbPartyName Is Nothing) Or (Not lblPartyName Is Nothing) Then
                        cmbPartyName.Visible = False
                        lblPartyName.Visible = True
                        ' Existing rows keep the read-only label; only a row being added gets a
                        ' selectable account, loaded with call type 1 for finyrid and bound only
                        ' when rows come back.
                        If ViewState("AddingNew") = True Then
                            cmbPartyName.Visible = True
                            lblPartyName.Visible = False
                            Dim dtset As DataSet
                            dtset = RunSPReturnDataSet(_str_sp_Name, New SqlParameter("@CallType", 1), New SqlParameter("@FinYrId", _finyrid))
                            If dtset.Tables(0).Rows.Count <> 0 Then
                                cmbPartyName.DataSource = dtset.Tables(0)
                                cmbPartyName.DataTextField = "accmst_sAccName"
                                cmbPartyName.DataValueField = "accmst_nAccNo"
                                cmbPartyName.DataBind()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Flips one shared direction word and ignores the clicked column: with nothing stored the
    ''' first click gives "asc", the next "desc", and so on.
    ''' </summary>
    Public Sub Sort_Grid(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs)
        If ViewState("sortgrid") = "asc" Then
            ViewState("sortgrid") = "desc"
        Else
            ViewState("sortgrid") = "asc"
        End If
        Me.viewGrid()
    End Sub

    ''' <summary>
    ''' Drops any edit, saves the new page for viewGrid to restore and rebinds; skipped when
    ''' isEditing was set earlier in the request.
    ''' </summary>
    Public Sub Change_Page(ByVal src As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)
        Try
            If Not isEditing Then
                _dgrid.EditItemIndex = -1
                ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", "-1")
                _dgrid.CurrentPageIndex = e.NewPageIndex
                ViewState.Add("DORROVIA.OACS.ADMIN.SALE.PAGENO", e.NewPageIndex & "")
                viewGrid()
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At Change_Page...." & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Passes every grid command name to CheckIsEditing so isEditing is set before the edit and
    ''' page handlers check it.
    ''' </summary>
    Protected Sub DataGrid_ItemCommand(ByVal obj As Object, ByVal e As DataGridCommandEventArgs)
        Me.CheckIsEditing(e.CommandName)
    End Sub

    'Checks to see if the datagrid is in edit mode
    Protected Sub CheckIsEditing(ByVal commandName As String)

        'If the EditItemIndex is not "-1" Then the DataGrid is in edit mode
        If (_dgrid.EditItemIndex <> -1) Then

            ' Cancel and Update are the only commands that may leave an open edit; any other name,
            ' including the empty one AddNew passes, sets the warning and the block.
            If (commandName <> "Cancel") And (commandName <> "Update") Then
                _str_warn = "Your changes have not been saved yet. Please press update to save your changes, or cancel to discard your changes, before selecting another item."
                Me.isEditing = True
            End If
        Else
            ' With no edit open, the stored edit index is reset to -1 to match the grid.
            ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", "-1")
        End If
    End Sub

    ''' <summary>
    ''' Appends a blank row to a fresh query result, moves the grid to the page holding it and puts
    ''' that row in edit mode.
    ''' </summary>
    Public Sub AddNew()

        Try
            ' Values go in column order of the query result; more values than it has columns makes
            ' Rows.Add throw, which ends in the busy warning.
            Dim arrNewRow() As Object = {-1, "", "", False, "0", -1}

            ' Called with an empty name so an edit already open blocks the add.
            Me.CheckIsEditing("")

            If (Me.isEditing = False) Then
                Me.AddingNew = True
                If _strSelect <> "" Then
                    Dim dtset As DataSet
                    Dim strQuery As String = _strSelect & " " & ViewState("sortgrid")
                    dtset = RunSQLReturnDS(strQuery)
                    dtset.Tables(0).Rows.Add(arrNewRow)
                    Dim intRow As Integer = dtset.Tables(0).Rows.Count
                    If intRow > 0 Then
                        intRow = intRow - 1
                        ' Puts the new row in edit. With 23 rows and page size 10, intRow is 22,
                        ' so the page index is 22 \ 10 = 2 and the edit index is 22 mod 10 = 2.
                        _dgrid.CurrentPageIndex = intRow \ _dgrid.PageSize
                        _dgrid.EditItemIndex = intRow Mod _dgrid.PageSize
                        ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", _dgrid.EditItemIndex & "")
                    End If
                    _dgrid.DataSource = dtset.Tables(0).DefaultView
                    _dgrid.DataBind()
                    Me.ResetPageIndex(_dgrid, dtset.Tables(0).DefaultView)
                    dtset.Dispose()
                    dtset = Nothing
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At Add New" & ex.ToString)
            _str_warn = "Server busy, please try after some time"
        End Try
    End Sub

    'Events....
    Public Sub doEdit(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        ' Saves the clicked row index to ViewState and the grid, then rebinds so the row renders
        ' with its edit controls.
        If Not isEditing Then
            ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", e.Item.ItemIndex & "")
            _dgrid.EditItemIndex = e.Item.ItemIndex
            viewGrid()
        End If
    End Sub

    ''' <summary>
    ''' The appended row is not in the re-run query, so cancelling an add makes it disappear.
    ''' </summary>
    Public Sub doCancel(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        _dgrid.EditItemIndex = -1
        ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", "-1")
        viewGrid()
        AddingNew = False
    End Sub

    ''' <summary>
    ''' Validates the narration, then inserts (id -1, account from the combo, call type 2) or
    ''' updates (existing id and hidden account id, call type 3), and closes the edit.
    ''' </summary>
    Public Sub doUpdate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Try
            Dim errString As New StringBuilder("Following error occured...<br>")
            Dim intAcctId, IntNarrationId As Integer
            Dim strNarration As String
            Dim bitDeflt As Boolean
            strNarration = CType(e.Item.FindControl("txtTName"), TextBox).Text
            bitDeflt = CType(e.Item.FindControl("cbx_Defualt"), CheckBox).Checked
            IntNarrationId = CInt(CType(e.Item.FindControl("NarrationID"), HtmlInputHidden).Value)

            'Checks frm fields
            errString.Append(Me.frmCheck("narration", strNarration, "", "Narration", "no"))
            ' Any text added after the seed string counts as a validation error; the method
            ' returns with the row still in edit and the message in str_warn.
            If Not errString.ToString.Equals("Following error occured...<br>") Then
                _str_warn = errString.ToString
                Exit Sub
            End If

            ' Writes only while a stored edit index exists; otherwise it falls through to the
            ' close-and-rebind steps.
            If Me.checkNull_Int(ViewState("DORROVIA.OACS.ADMIN.SALE.EDITINDEX")) > -1 Then
                If IntNarrationId <> -1 Then
                    Dim hdnAcctID As HtmlInputHidden = CType(e.Item.FindControl("hdn_IdAcct"), HtmlInputHidden)
                    intAcctId = CInt(hdnAcctID.Value)
                    ' Every '#' in the text is saved as an HTML line break.
                    RunSP("ps_Narration_Add_Update_Delete", New SqlParameter("@CallType", 3), New SqlParameter("@NarrationId", IntNarrationId), New SqlParameter("@NarrationDesc", strNarration.Replace("#", "<br>")), New SqlParameter("@DefualtNarration", bitDeflt), New SqlParameter("@Narration_IAcctId", intAcctId))
                Else
                    Dim CmbAcct As DropDownList = CType(e.Item.FindControl("cmbACCName"), DropDownList)
                    intAcctId = CInt(CmbAcct.SelectedValue.ToString)
                    RunSP("ps_Narration_Add_Update_Delete", New SqlParameter("@CallType", 2), New SqlParameter("@NarrationDesc", strNarration.Replace("#", "<br>")), New SqlParameter("@DefualtNarration", bitDeflt), New SqlParameter("@Narration_IAcctId", intAcctId))
                End If
                AddingNew = False
            End If
            ' This alert is written even when the edit index was -1 and nothing was saved.
            Response.Write("<script> alert('Data updated succesfully');")
            Response.Write("</script>")
            ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", "-1")
            _dgrid.EditItemIndex = -1
            viewGrid()

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At doUpdate" & ex.ToString)
            _str_warn = "Server busy, please try after some time"
        End Try
    End Sub




    ''' <summary>
    ''' Deletes the row keyed by the command argument with call type 4, the parameter name depending
    ''' on the procedure; an unmatched str_sp_Name deletes nothing but still rebinds.
    ''' </summary>
    Public Sub doDelete(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Try

            If _str_sp_Name = "ps_Bank_Instruction_Add_Update_Delete" Then
                RunSP("ps_Bank_Instruction_Add_Update_Delete", New SqlParameter("@CallType", 4), New SqlParameter("@BankInstructinIdPk", e.CommandArgument))
            ElseIf _str_sp_Name = "ps_Narration_Add_Update_Delete" Then
                RunSP("ps_Narration_Add_Update_Delete", New SqlParameter("@CallType", 4), New SqlParameter("@NarrationId", e.CommandArgument))
            ElseIf _str_sp_Name = "ps_User_Info_Add_Update_Delete" Then
                RunSP("ps_User_Info_Add_Update_Delete", New SqlParameter("@CallType", 4), New SqlParameter("@LgUsername", e.CommandArgument))
            End If
            viewGrid()
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("AT doDelete..." & ex.ToString)
            _str_warn = "Server busy, please try after some time"
        End Try
    End Sub

    ''' <summary>
    ''' Same validation, insert-or-update choice and close-and-rebind steps as doUpdate, but for
    ''' bank instruction rows with their own control and parameter names.
    ''' </summary>
    Public Sub doUpdate_BankInstruction(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Try
            Dim errString As New StringBuilder("Following error occured...<br>")
            Dim intAcctId, IntBankInstrctionId As Integer
            Dim strBankInstruction As String
            Dim bitDeflt As Boolean
            strBankInstruction = CType(e.Item.FindControl("txtIName"), TextBox).Text
            bitDeflt = CType(e.Item.FindControl("cbx_Defualt"), CheckBox).Checked
            IntBankInstrctionId = CInt(CType(e.Item.FindControl("BankInstructionId"), HtmlInputHidden).Value)

            'Checks frm fields
            errString.Append(Me.frmCheck("narration", strBankInstruction, "", "Narration", "no"))
            If Not errString.ToString.Equals("Following error occured...<br>") Then
                _str_warn = errString.ToString
                Exit Sub
            End If

            If Me.checkNull_Int(ViewState("DORROVIA.OACS.ADMIN.SALE.EDITINDEX")) > -1 Then
                If IntBankInstrctionId <> -1 Then
                    Dim hdnAcctID As HtmlInputHidden = CType(e.Item.FindControl("hdn_IdAcct"), HtmlInputHidden)
                    intAcctId = CInt(hdnAcctID.Value)
                    RunSP("ps_Bank_Instruction_Add_Update_Delete", New SqlParameter("@CallType", 3), New SqlParameter("@BankInstructinIdPk", IntBankInstrctionId), New SqlParameter("@BankInstructions", strBankInstruction.Replace("#", "<br>")), New SqlParameter("@DefualtInstructions", bitDeflt), New SqlParameter("@BankInstructions_IAcctId", intAcctId))
                Else
                    Dim CmbAcct As DropDownList = CType(e.Item.FindControl("cmbACCName"), DropDownList)
                    intAcctId = CInt(CmbAcct.SelectedValue.ToString)
                    RunSP("ps_Bank_Instruction_Add_Update_Delete", New SqlParameter("@CallType", 2), New SqlParameter("@BankInstructions", strBankInstruction.Replace("#", "<br>")), New SqlParameter("@DefualtInstructions", bitDeflt), New SqlParameter("@BankInstructions_IAcctId", intAcctId))
                End If
                AddingNew = False
            End If
            Response.Write("<script> alert('Data updated succesfully');")
            Response.Write("</script>")
            ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", "-1")
            _dgrid.EditItemIndex = -1
            viewGrid()

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At doUpdate" & ex.ToString)
            _str_warn = "Server busy, please try after some time"
        End Try
    End Sub

    ''' <summary>
    ''' Renames an existing login (CallType 3, new name plus old name).
    ''' </summary>
    Public Sub doUpdateUser(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Try

            Dim errString As New StringBuilder("Following error occured...<br>")
            Dim strUserNewName, struserName As String
            strUserNewName = CType(e.Item.FindControl("txtUserName"), TextBox).Text
            ' The hidden field carries the current login name, which the rename uses as its key
            ' alongside the new name from the text box.
            struserName = CType(e.Item.FindControl("userName"), HtmlInputHidden).Value

            errString.Append(Me.frmCheck("alpha numeric", strUserNewName, "", "Login Name", "no"))
            errString.Append(Me.frmCheck("alpha numeric", struserName, "", "Login Name", "no"))
            If Not errString.ToString.Equals("Following error occured...<br>") Then
                _str_warn = errString.ToString
                Exit Sub
            End If

            If Me.checkNull_Int(ViewState("DORROVIA.OACS.ADMIN.SALE.EDITINDEX")) > -1 Then
                ' When the hidden name is "-1", nothing is written and the edit is still closed.
                If struserName <> "-1" Then
                    RunSP("ps_User_Info_Add_Update_Delete", New SqlParameter("@CallType", 3), New SqlParameter("@LgUsername", strUserNewName), New SqlParameter("@LgUserNameHid", struserName))
                End If
                AddingNew = False
            End If
            Response.Write("<script> alert('Data updated succesfully');")
            Response.Write("</script>")
            ViewState.Add("DORROVIA.OACS.ADMIN.SALE.EDITINDEX", "-1")
            _dgrid.EditItemIndex = -1
            viewGrid()

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("At Update User Info...." & ex.ToString)
            _str_warn = "Server busy, please try after some time"
        End Try
    End Sub

End Class
