Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports BusinessLayers
Imports Fx = Tests.CompanyFixture

''' <summary>A page with the editing grid: it inherits clsDataGridEditing and wires its handlers.</summary>
Public Class GridPage
    Inherits clsDataGridEditing

    ''' <summary>The select's columns: 0 the key, 1 the text, 5 the account (AddNew's placeholder row fits them).</summary>
    Public Sub New(sql As String, sp As String)
        ' A page size of 2 makes a three-row table span two pages, which the narration test relies
        ' on when it sorts and changes page.
        dgrid = New DataGrid With {.AllowPaging = True, .PageSize = 2, .AutoGenerateColumns = False}
        ' Column 0 has no data field; after AddNew, the narration test reads the new row's number
        ' from its cell.
        dgrid.Columns.Add(New BoundColumn)
        ' The edit template carries every id that the narration, bank-instruction and user grids
        ' use, so one page class serves all three tests. The check box has no column, so it stays
        ' unchecked until a test sets it.
        dgrid.Columns.Add(New TemplateColumn With {.ItemTemplate = New Cell(GetType(Label), "lblText", "[1]"), .EditItemTemplate = New Cell(GetType(TextBox), "txtTName", "[1]", GetType(TextBox), "txtIName", "[1]", GetType(TextBox), "txtUserName", "[1]", GetType(CheckBox), "cbx_Defualt", Nothing,
            GetType(HtmlInputHidden), "NarrationID", "[0]", GetType(HtmlInputHidden), "BankInstructionId", "[0]", GetType(HtmlInputHidden), "userName", "[1]", GetType(HtmlInputHidden), "hdn_IdAcct", "[5]")})
        ' The template binds nothing for the account drop-down. Its visibility differs between an
        ' added row and an edited row, and that is not set here.
        dgrid.Columns.Add(New TemplateColumn With {.ItemTemplate = New Cell(GetType(Label), "lblACCName", Nothing), .EditItemTemplate = New Cell(GetType(DropDownList), "cmbACCName", Nothing, GetType(Label), "lblACCName", Nothing)})
        AddHandler dgrid.ItemDataBound, AddressOf populateSerialNumber
        ' The select, the procedure name and finyrid = 1 must all be set here, because the tests
        ' call viewGrid and the do* handlers straight after construction.
        strSelect = sql
        str_sp_Name = sp
        finyrid = 1
    End Sub

    Public Function Row(index As Integer, Optional command As String = "Update") As DataGridCommandEventArgs
        ' Wraps an existing item as a command event, defaulting to "Update", so a test can call a
        ' handler as a button click would. The index counts items on the current page only.
        Return New DataGridCommandEventArgs(dgrid.Items(index), dgrid, New CommandEventArgs(command, Nothing))
    End Function

    Public Sub ItemCommand(command As String, index As Integer)
        ' Goes through DataGrid_ItemCommand rather than a specific do* method, so the base class's
        ' own command dispatch runs as it would on a page.
        DataGrid_ItemCommand(dgrid, Row(index, command))
    End Sub

    Public Function Find(Of T As Control)(index As Integer, id As String) As T
        ' FindControl searches within that one item, so an id repeated in every row resolves to
        ' this row's control. An unknown id gives Nothing, and a control of another type makes
        ' CType throw.
        Return CType(dgrid.Items(index).FindControl(id), T)
    End Function

    Public Function Texts() As String
        ' Reads the first control in column 1 of each item on the current page. In view mode that
        ' is the Label, and in edit mode the txtTName TextBox; both are ITextControl. Two rows
        ' give "note a,note b", and an empty page gives "".
        Return String.Join(",", dgrid.Items.Cast(Of DataGridItem).Select(Function(i) CType(i.Cells(1).Controls(0), ITextControl).Text))
    End Function
End Class

''' <summary>A template cell: controls as type, id, bound column (Nothing: unbound), ...</summary>
Public Class Cell
    Implements ITemplate
    ''' <summary>
    ''' A flat list read in triples of control type, id, and column expression or Nothing. Its
    ''' length must be a multiple of three.
    ''' </summary>
    Private ReadOnly parts() As Object

    Public Sub New(ParamArray parts() As Object)
        Me.parts = parts
    End Sub

    Public Sub InstantiateIn(container As Control) Implements ITemplate.InstantiateIn
        For i As Integer = 0 To parts.Length - 1 Step 3
            ' A new control is made on every call, because the grid instantiates the template once
            ' for each item. A Nothing column stays Nothing through CStr, which leaves the control
            ' unbound.
            Dim c = CType(Activator.CreateInstance(CType(parts(i), Type)), Control), column = CStr(parts(i + 2))
            c.ID = CStr(parts(i + 1))
            ' Binding waits for DataBinding, because DataItem is only set while the grid binds.
            ' Hidden inputs get Value, and any other bound control must expose a Text property. An
            ' expression such as "[1]" reads the row's second field by position, for example
            ' NarrationDesc.
            If column IsNot Nothing Then AddHandler c.DataBinding, Sub() c.GetType().GetProperty(If(TypeOf c Is HtmlInputHidden, "Value", "Text")).SetValue(c, CStr(DataBinder.Eval(CType(c.NamingContainer, DataGridItem).DataItem, column)))
            container.Controls.Add(c)
        Next
    End Sub
End Class

''' <summary>Chart of accounts, items, the editing grid and employee profiles in the shared company.</summary>
<Collection("Company")>
Public Class MastersTests
    ''' <summary>
    ''' The Company collection's shared fixture: every test writes into the same company database,
    ''' so each test uses its own names and accounts.
    ''' </summary>
    Private ReadOnly company As Fx

    Public Sub New(ByVal company As Fx)
        Me.company = company
    End Sub

    ''' <summary>
    ''' Fixes the contact, address and note arguments, so only flag, group, balance, name, more and
    ''' template vary. It returns the new account number, or 0 when the name already exists.
    ''' </summary>
    Private Shared Function Save(coa As clsCOA, flag As String, grp As Integer, bal As String, name As String, Optional more As String = "N", Optional template As String = "0") As Integer
        Return coa.saveAccountInfo("AccountSave", flag, grp, bal, True, name, "3", "A", Fx.YearStart, Fx.YearEnd, "1", more, "Mr", "1 Road", "", "Hull", "HU1", "UK", "c@example.test", "01", "02", template, "Carl", 0, "0", "pays late")
    End Function

    Private Function Delete(coa As clsCOA, acc As Integer) As Integer
        ' Result codes seen in these tests: 1 deleted, -1 a group that still has a child, -2 an
        ' account with postings, -3 an account with a non-zero opening balance.
        Return coa.returnResultDeleteAcct("AccountDelete", CStr(acc), "A", "1")
    End Function

    <Fact>
    Public Sub ChartOfAccountsSavesReadsEditsAndDeletes()
        Dim coa As New clsCOA
        company.Post()
        Dim grp = Save(coa, "G", 13, "0", "Masters Debtors")
        ' The opening balance of 250 is read back below as 250.00.
        Dim acc = Save(coa, "A", grp, "250", "Masters Customer", "Y")
        Using r = coa.returnLedgerDetail(acc, 1)
            Assert.True(r.Read())
            Assert.Equal(acc & "|Masters Customer|5|250.00|" & grp & "|A|D|C|pays late", ReadTests.Row(r))
        End Using
        Using r = coa.returnSupplierCustomerDetail(acc, 1)
            Assert.True(r.Read())
            Assert.Equal(acc & "|1|Mr|1 Road||Hull|HU1|UK|c@example.test|01|02|Carl|0|0", ReadTests.Row(r))
        End Using
        ' A ledger gets one ACCBAL row per month end from 20260430 to 20270331, which is twelve
        ' rows.
        Assert.Equal(12, CInt(company.Exec("SELECT COUNT(*) FROM ACCBAL WHERE accbal_nAccNo = @a AND accbal_lMonthEndDt BETWEEN 20260430 AND 20270331", "@a", acc)))
        ' The edit returns the account number. The next read shows the balance back at 0.00 and
        ' the note cleared.
        Assert.Equal(acc, coa.returnResultEditAcct("AccountEdit", CStr(acc), "Masters Client", CStr(grp), "3", "0", True, "A", "1"))
        Using r = coa.returnLedgerDetail(acc, 1)
            Assert.True(r.Read())
            Assert.Equal(acc & "|Masters Client|5|0.00|" & grp & "|A|D|C|", ReadTests.Row(r))
        End Using
        ' The ledger goes first, because deleting a group that still has a child returns -1.
        Assert.Equal(1, Delete(coa, acc))
        Assert.Equal(1, Delete(coa, grp))
        ' Checks the edited name, so a true result here would mean the renamed row survived.
        Assert.False(coa.isAlreadyExist("ACCMST", "Masters Client", 1))
    End Sub

    <Fact>
    Public Sub AccountSaveAndDeleteRefuseANameChildrenPostingsAndABalance()
        Dim coa As New clsCOA
        company.Post()
        Dim grp = Save(coa, "G", 13, "0", "Refusal Group")
        Dim acc = Save(coa, "A", grp, "75", "Refusal Ledger")
        ' Saving a duplicate name returns 0 and adds no account.
        Assert.Equal(0, Save(coa, "A", grp, "0", "Refusal Ledger"))
        Assert.True(coa.isAlreadyExist("ACCMST", "Refusal Ledger", 1))
        Assert.Equal(-1, Delete(coa, grp))
        ' Returns -3 because the opening balance is 75. The balance is then zeroed directly so the
        ' next refusal can be reached.
        Assert.Equal(-3, Delete(coa, acc))
        company.Exec("UPDATE ACCMST SET accmst_dCurrOpnBal = 0 WHERE accmst_nAccNo = @a", "@a", acc)
        ' A journal that debits and credits the same ledger by 10 is enough for -2, even though
        ' the net effect is zero.
        ReadTests.NewDoc(company, "JV", 20260420, 1, acc, 10, "D", acc, 10, "C")
        Assert.Equal(-2, Delete(coa, acc))
    End Sub

    <Fact>
    Public Sub TemplateAccountIsAddedAndDeleted()
        Dim coa As New clsCOA
        company.Post()
        ' template:="1" also adds a row to OACS_ACCMST with template id 1, which count finds.
        Dim no = Save(coa, "A", 13, "0", "Template Debtor", template:="1")
        ' The lambda runs the query on each call, so the counts before and after the delete can be
        ' compared.
        Dim count = Function() Fx.Scalar(Nothing, "SELECT COUNT(*) FROM OACS_ACCMST WHERE accmst_nTemplateId = 1 AND accmst_nAccNo = @n AND accmst_sAccName = 'Template Debtor'", "@n", no)
        Assert.Equal(1, CInt(count()))
        ' Replaces the context with one that has no posted fields and an empty session before the
        ' template delete.
        FormContext.Post()
        Assert.Equal(1, coa.returnResultDeleteAcctTemp(CStr(no), "1", 1))
        Assert.Equal(0, CInt(count()))
    End Sub

    <Fact>
    Public Sub ItemIsSavedFetchedEditedAndDeleted()
        company.Post("ProductName", "Masters Bolt", "Desc", "Steel bolt", "OpenQty", "10", "OpenVal", "25", "MinQty", "2", "PurRate", "2.5", "PurUnit", "0", "PurAcc", "0", "SalesRate", "4", "SalesUnit", "1", "SalesAcc", "21")
        Dim item As New clsItemSetup_Add With {.lblWarn = New Label, .productName1 = "Masters Bolt", .productDesc = "Steel bolt", .openingQty = 10, .openingValue = 25, .minQuty = 2, .purchaseRate = 2.5, .purchaseUnit = 0, .purchaseAccount = 0, .SaleRate = 4, .SaleUnit = 1, .SaleAccount = 21}
        ' The returned item code keys the fetch, the edit and both deletes.
        Dim code = item.SaveData("05/04/2026", Fx.YearStart, Fx.YearEnd, 1), read As New clsItemSetup_Add
        Assert.Equal(1, read.Fetch_Data(code, 1))
        Assert.Equal("Masters Bolt|Steel bolt|10|25|2|2.5|0|0|4|1|21", ReadTests.Fields(read))
        item.productName1 = "Masters Nut"
        item.SaleRate = 6
        item.SaleUnit = 0
        item.SaleAccount = 0
        ' Only the name and the sale rate, unit and account change. A successful edit returns the
        ' same code.
        Assert.Equal(code, item.SaveDataEdit(code, 1))
        Assert.Equal(1, read.Fetch_Data(code, 1))
        Assert.Equal("Masters Nut|6|0|0", read.productName1 & "|" & read.SaleRate & "|" & read.SaleUnit & "|" & read.SaleAccount)
        ' Sets the item's total sales quantity directly: with 3 sold, delete returns -2, and with
        ' 0 sold it returns 1.
        Dim sold = Sub(qty As Integer) company.Exec("UPDATE ITMMST SET itmmst_dTotSalesQty = @q WHERE itmmst_nItemCode = @c", "@q", qty, "@c", code)
        sold(3)
        Assert.Equal(-2, item.Delete(code, 1))
        sold(0)
        Assert.Equal(1, item.Delete(code, 1))
        ' Deleting the item also removes its NARMST row.
        Assert.Equal(0, CInt(company.Exec("SELECT COUNT(*) FROM NARMST WHERE narmst_sItemCode = @c", "@c", code)))
    End Sub

    <Fact>
    Public Sub NarrationGridPagesSortsAddsEditsAndDeletes()
        Dim acc = ReadTests.NewAccount(company, "Grid Ledger", "D")
        For Each note In {"note a", "note b", "note c"}
            company.Exec("INSERT INTO NARRATION (NarrationDesc, Narration_IAcctId) VALUES (@t, @a)", "@t", note, "@a", acc)
        Next
        ' Returns the smallest matching NarrationId, or DBNull when no row matches, because MIN
        ' over no rows is NULL.
        Dim find = Function(where As String) company.Exec("SELECT MIN(NarrationId) FROM NARRATION WHERE Narration_IAcctId = @a AND " & where, "@a", acc)
        company.Post()
        ' The six selected columns line up with GridPage's template: key, text, an empty column,
        ' the default flag, '0', and the account.
        Dim page As New GridPage("SELECT NarrationId, NarrationDesc, '', DefualtNarration, '0', Narration_IAcctId FROM NARRATION WHERE Narration_IAcctId = " & acc & " ORDER BY NarrationId", "ps_Narration_Add_Update_Delete")
        Dim grid = page.dgrid
        ' viewGrid returns the total of 3, although only two rows are on the first page.
        Assert.Equal(3, page.viewGrid())
        Assert.Equal("note a,note b", page.Texts())
        page.Sort_Grid(grid, Nothing)
        ' After two sort calls the order is descending, so page one shows c then b.
        page.Sort_Grid(grid, Nothing)
        Assert.Equal("note c,note b", page.Texts())
        ' Page index 1 is the second page, which holds the one remaining row, a.
        page.Change_Page(grid, New DataGridPageChangedEventArgs(grid, 1))
        Assert.Equal("note a", page.Texts())

        page.AddNew()
        ' AddNew appends an empty edit row after a, with 4 in column 0.
        Assert.Equal("note a,|4", page.Texts() & "|" & grid.Items(1).Cells(0).Text)
        Dim accounts = page.Find(Of DropDownList)(1, "cmbACCName")
        Assert.True(accounts.Visible)
        accounts.SelectedValue = CStr(acc)
        page.Find(Of TextBox)(1, "txtTName").Text = "note d"
        ' After the insert the grid keeps both the descending sort and the second page. d and c
        ' fill page one, so b then a are shown.
        page.doUpdate(grid, page.Row(1))
        Assert.IsType(Of Integer)(find("NarrationDesc = 'note d'"))
        Assert.Equal("note b,note a", page.Texts())

        ' Editing an existing row hides the account drop-down that the added row showed.
        page.doEdit(grid, page.Row(0, "Edit"))
        Assert.False(page.Find(Of DropDownList)(0, "cmbACCName").Visible)
        page.Find(Of TextBox)(0, "txtTName").Text = "note b2"
        page.Find(Of CheckBox)(0, "cbx_Defualt").Checked = True
        page.doUpdate(grid, page.Row(0))
        ' The bare DefualtNarration condition only matches once the checked box has been saved.
        Assert.IsType(Of Integer)(find("NarrationDesc = 'note b2' AND DefualtNarration"))

        page.doEdit(grid, page.Row(0, "Edit"))
        page.Find(Of TextBox)(0, "txtTName").Text = ""
        page.doUpdate(grid, page.Row(0))
        ' Blank text is refused, and the reason is left in str_warn.
        Assert.Equal("Following error occured...<br>Narration is required.<br>", page.str_warn)
        page.ItemCommand("Delete", 1)
        ' The row is still in edit mode after the refused update, so a delete command gets the
        ' unsaved-changes warning.
        Assert.StartsWith("Your changes have not been saved yet.", page.str_warn)
        page.doCancel(grid, page.Row(0, "Cancel"))
        ' Cancel leaves no row in edit mode.
        Assert.Equal(-1, grid.EditItemIndex)
        ' doDelete takes the row's key from the command argument; afterwards find gives DBNull.
        page.doDelete(grid, New CommandEventArgs("Delete", find("NarrationDesc = 'note a'")))
        Assert.IsType(Of DBNull)(find("NarrationDesc = 'note a'"))
        page.doDelete(grid, New CommandEventArgs("Delete", find("NarrationDesc = 'note b2'")))
        ' With a and b2 gone, d and c fit on one page, still descending.
        Assert.Equal("note d,note c", page.Texts())
    End Sub

    <Fact>
    Public Sub BankInstructionAndLoginRowsAreUpdatedAndDeleted()
        Dim bank = ReadTests.NewAccount(company, "Grid Bank", "B", 0, 9)
        company.Exec("INSERT INTO BANKINSTRUCTION (BankInstructions, BankInstructions_IAcctId) VALUES ('pay on friday', @a)", "@a", bank)
        ' One login for this company's database, so the user grid below starts with a single
        ' gridclerk row.
        Fx.Scalar(Nothing, "INSERT INTO aSTormeTor (LgUsername, LgCategory, LgDBName) VALUES ('gridclerk1', 1, @db)", "@db", company.DbName)
        company.Post()
        Dim page As New GridPage("SELECT BankInstructinIdPk, BankInstructions, '', DefualtInstructions, '0', BankInstructions_IAcctId FROM BANKINSTRUCTION WHERE BankInstructions_IAcctId = " & bank & " ORDER BY 1", "ps_Bank_Instruction_Add_Update_Delete")
        Assert.Equal(1, page.viewGrid())
        page.doEdit(page.dgrid, page.Row(0, "Edit"))
        page.Find(Of TextBox)(0, "txtIName").Text = "pay on monday"
        ' Bank rows use their own update handler and the txtIName box.
        page.doUpdate_BankInstruction(page.dgrid, page.Row(0))
        Assert.Equal("pay on monday", page.Texts())
        page.doDelete(page.dgrid, New CommandEventArgs("Delete", company.Exec("SELECT BankInstructinIdPk FROM BANKINSTRUCTION WHERE BankInstructions_IAcctId = @a", "@a", bank)))
        Assert.Equal("", page.Texts())
        ' With its only row deleted the grid is empty, and viewGrid returns -1.
        Assert.Equal(-1, page.viewGrid())

        ' The LIKE filter keeps only this test's gridclerk logins out of the shared login table.
        Dim users As New GridPage("SELECT LgId, LgUsername, '', 0, '', 0 FROM oacs.aSTormeTor WHERE LgUsername LIKE 'gridclerk%' ORDER BY 2", "ps_User_Info_Add_Update_Delete")
        Assert.Equal(1, users.viewGrid())
        ' Renaming twice shows that a row already renamed can be renamed again.
        For Each name In {"gridclerk2", "gridclerk3"}
            users.doEdit(users.dgrid, users.Row(0, "Edit"))
            users.Find(Of TextBox)(0, "txtUserName").Text = name
            users.doUpdateUser(users.dgrid, users.Row(0))
            Assert.Equal(name, users.Texts())
        Next
        ' Renaming leaves the login's database name unchanged.
        Assert.Equal(company.DbName, Fx.Scalar(Nothing, "SELECT LgDBName FROM aSTormeTor WHERE LgUsername = 'gridclerk3'"))
        ' User rows are deleted by user name, not by id.
        users.doDelete(users.dgrid, New CommandEventArgs("Delete", "gridclerk3"))
        Assert.Equal(-1, users.viewGrid())
    End Sub

    <Fact>
    Public Sub EmployeeProfileIsSavedWithItsLogin()
        Dim profile As New clsProfileMgmt
        ' Post returns the context, and one session value is set to "1" before the saves.
        company.Post().Session("DORROVIA.OACS.CLIENT.FINYRID") = "1"
        ' The first save passes 0 and no login. The second passes 1 with a user name and password,
        ' changes the title, city and salary, and a login row then exists.
        Assert.Equal(1, profile.returnResultSaveData(0, "PRF01", "Ann Clerk", "Clerk", "1 Road", "", "Leeds", "LS1", "UK", "NI1", "TX1", "01/01/1990", "F", "S", "20000", "A", "01/04/2026", "N", "", ""))
        Assert.Equal(1, profile.returnResultSaveData(1, "PRF01", "Ann Clerk", "Senior Clerk", "1 Road", "", "York", "YO1", "UK", "NI1", "TX1", "01/01/1990", "F", "S", "24000", "A", "01/04/2026", "N", "prfclerk", "s3cret"))
        ' The stored password is not the text typed, and the login is tied to this company's
        ' database.
        Assert.Equal("czNjcmV0|" & company.DbName, Fx.Scalar(Nothing, "SELECT LgPassword || '|' || LgDBName FROM aSTormeTor WHERE LgUsername = 'prfclerk' AND LgEmployeeId = 'PRF01'"))
        Using r = CType(profile.returnEmployeeInfo("PRF01"), IDataReader)
            Assert.True(r.Read())
            ' The read shows the second save's values, with the salary to two decimal places and
            ' the login name last.
            Assert.Equal("1|PRF01|Ann Clerk|Senior Clerk|1 Road||York|YO1|UK|NI1|TX1|01/01/1990|F|S|24000.00|A|01/04/2026|N|prfclerk", ReadTests.Row(r))
        End Using
        ' Lists every login of this company as name/employee id in id order, with '-' for none.
        ' Any added or relinked login changes the string.
        Dim logins = Function() Fx.Scalar(Nothing, "SELECT string_agg(LgUsername || '/' || coalesce(LgEmployeeId, '-'), ',' ORDER BY LgId) FROM aSTormeTor WHERE LgDBName = @db", "@db", company.DbName)
        Dim before = logins(), context = company.Post()
        ' The only login with no employee id is the company's existing one, so saving a profile
        ' under its name must be refused.
        Dim admin = CStr(Fx.Scalar(Nothing, "SELECT LgUsername FROM aSTormeTor WHERE LgDBName = @db AND LgEmployeeId IS NULL", "@db", company.DbName))
        ' The clash returns 0.
        Assert.Equal(0, profile.returnResultSaveData(1, "PRF01", "Ann Clerk", "Clerk", "1 Road", "", "Leeds", "LS1", "UK", "NI1", "TX1", "01/01/1990", "F", "S", "20000", "A", "01/04/2026", "N", admin, "x"))
        context.Response.Flush()
        ' Flushing pushes anything the save wrote into Output; an empty result shows the refusal
        ' wrote nothing to the response.
        Assert.Equal("", CType(CType(context, IServiceProvider).GetService(GetType(Web.HttpWorkerRequest)), FormContext).Output.ToString())
        ' An unchanged list shows the refused save neither added a login nor linked the existing
        ' one to the employee.
        Assert.Equal(before, logins())
    End Sub
End Class
