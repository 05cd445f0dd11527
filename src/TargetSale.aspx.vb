Imports POSMySQL.POSControl
Imports POSReportClass
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls

''' <summary>
''' Shows and edits monthly sales targets per branch for a chosen year, drawing them as a hand-built
''' HTML table. On first load, Page_Load fills the year list and picks the year. It uses
''' Session("targetYear") when the URL carries Action=update and the current year otherwise, then
''' loads the rows through ClsSaleReports.TargetSale and passes them to GenarateGridView, which
''' writes the table into myTable. An Edit link reloads the page with Action and shopID so that
''' branch's row shows twelve inputs; its Save button posts back, and Page_Load then deletes that
''' branch's targets for the year and inserts one per filled month before redirecting.
''' Session("targetYear") carries the chosen year between requests, and the connection opened in
''' Page_Load is closed in Page_Unload.
''' </summary>
Public Class Preferences_TargetSale
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents lbQuestionHeader As System.Web.UI.WebControls.Label
    Protected WithEvents ddlTargetYear As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Receives the whole table markup built by GenarateGridView through its InnerHtml.
    ''' </summary>
    Protected WithEvents myTable As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Database helper used by every query on this page; it opens the connection and is passed
    ''' along with it to each ClsSaleReports method.
    ''' </summary>
    Dim objDB As New CDBUtil()
    ''' <summary>
    ''' Page_Load replaces this with the connection EstablishConnection returns, so queries never
    ''' use the instance created here; Page_Unload closes whichever one is held.
    ''' </summary>
    Dim objCnn As New MySqlConnection()

    ''' <summary>
    ''' Supplies the year entries that TargetYear copies into ddlTargetYear.
    ''' </summary>
    Dim objDDL As New DropDownListDate

    ''' <summary>
    ''' Typed view of the request's profile, cast from Context.Profile.
    ''' </summary>
    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the running application object, cast from Context.ApplicationInstance to
    ''' ASP.GlobalParam; the cast throws if the application object is of another type.
    ''' </summary>
    Protected ReadOnly Property ApplicationInstance As ASP.GlobalParam
        Get
            Return CType(Context.ApplicationInstance, ASP.GlobalParam)
        End Get
    End Property

#Region "PageLoad"

    ''' <summary>
    ''' Runs on every request. The first-load block builds the table, while the Save and Cancel
    ''' blocks act only when the posted form carries the matching submit button name and value from
    ''' the edit row.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Opened first so that every later query in this request, including the one in the
        ' year-change handler, has a connection.
        objCnn = objDB.EstablishConnection()


        ' Put user code to initialize the page here
        If Not IsPostBack Then

            ' The list must be filled before SelectedValue is set below, because setting a value
            ' that is not among the items throws.
            TargetYear()

            ' Edit links add Action=update, so while editing, the year shown is the one remembered
            ' in the session from the previous view rather than the current year.
            If Request.Params("Action") = "update" Then

                ddlTargetYear.SelectedValue = CStr(Session("targetYear"))

            Else

                ' For example, in 2024 this selects "2024", which requires the current year to be
                ' among the entries TargetYear added.
                ddlTargetYear.SelectedValue = CStr(Now.Year)

            End If

            ' The same call, with -1 as the branch argument and the selected year, is made in the
            ' year-change handler; each returned item becomes one table row.
            Dim objSaleReports As List(Of TargetSale_Data) = ClsSaleReports.TargetSale(objDB, objCnn, -1, CInt(ddlTargetYear.SelectedValue))

            GenarateGridView(objSaleReports)

            ' Remembered so that a later visit through an Edit link reopens the same year.
            Session("targetYear") = ddlTargetYear.SelectedValue

        End If

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Save
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        If Request.Form("update") = "Save" Then

            ' On Save, the year comes from the dropdown as posted back and shopID from the request
            ' parameters, which cover both query string and form fields. Each month is inserted
            ' only if both its box and shopID are numeric. A box left empty or holding text
            ' therefore leaves that month with no target after the save.
            Dim validDate As Date

            ' Deleting the branch's whole year first means a save replaces its targets rather than
            ' merging with them.
            ClsSaleReports.DeleteTarget(objDB, objCnn, CInt(Request.Params("shopID")), CInt(ddlTargetYear.SelectedValue))

            '+++++++++++++++++++++++++++++++++++++ Jan +++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget1")) And IsNumeric(Request.Params("shopID")) Then
                ' Each target is keyed by the first day of its month; for example, year 2024 and
                ' txtTarget3 = "1500" inserts 1500 dated 1 March 2024.
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 1, 1)
                ' CDec turns the checked text into the decimal amount. The same pattern repeats
                ' below for months 2 to 12, with txtTargetN mapped to month N.
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget1")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Feb +++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget2")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 2, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget2")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Mar +++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget3")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 3, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget3")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Apr +++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget4")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 4, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget4")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ May +++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget5")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 5, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget5")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ June ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget6")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 6, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget6")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ July ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget7")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 7, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget7")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Aug ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget8")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 8, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget8")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Sep ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget9")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 9, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget9")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Oct ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget10")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 10, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget10")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Nov ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget11")) And IsNumeric(Request.Params("shopID")) Then
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 11, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget11")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            '+++++++++++++++++++++++++++++++++++++ Dec ++++++++++++++++++++++++++++++++++++++++++++
            If IsNumeric(Request.Form("txtTarget12")) And IsNumeric(Request.Params("shopID")) Then
                ' After December, the page redirects to TargetSale.aspx with no Action or shopID,
                ' so the next load shows the read-only table for the current year, which need not
                ' be the year just saved.
                validDate = New Date(CInt(ddlTargetYear.SelectedValue), 12, 1)
                ClsSaleReports.InsertTarget(objDB, objCnn, CInt(Request.Params("shopID")), validDate, CDec(Request.Form("txtTarget12")))
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            Response.Redirect("TargetSale.aspx")

        End If

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Cancel
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        If Request.Form("cancel") = "Cancel" Then

            ' Drops the edits by reloading without Action, which returns the table to read-only
            ' mode and to the current year; by default Response.Redirect ends the response, so
            ' nothing after it runs.
            Response.Redirect("TargetSale.aspx")

        End If

    End Sub

#End Region

#Region "GenarateGridView"

    ''' <summary>
    ''' Builds the table as one string and assigns it to myTable, with rows in the order of objData.
    ''' Every row whose ProductLevelID equals the shopID parameter is rendered editable when
    ''' Action=update; all other rows are read-only and carry an Edit link.
    ''' </summary>
    Public Sub GenarateGridView(ByVal objData As List(Of TargetSale_Data))


        Dim strHTML As String = ""
        Dim i As Integer


        ' Every body row must emit the same sixteen cells as this header: number, branch, twelve
        ' months, total and edit.
        strHTML &= " <table cellspacing="" 0""  cellpadding="" 4""  border="" 1""  style="" border-color:#000666;border-width:1px;border-style:None;border-collapse:collapse;width:100%;"" >"
        strHTML &= " <thead>"
        strHTML &= " <tr>"
        strHTML &= " <tr class="" smallTdHeader""  style="" text-align: center; background-color: #507093; color: #fff;"" >"
        strHTML &= " <td>#</td>"
        strHTML &= " <td>Branch</td>"
        strHTML &= " <td>January</td>"
        strHTML &= " <td>February</td>"
        strHTML &= " <td>March</td>"
        strHTML &= " <td>April</td>"
        strHTML &= " <td>May</td>"
        strHTML &= " <td>June</td>"
        strHTML &= " <td>July</td>"
        strHTML &= " <td>August</td>"
        strHTML &= " <td>September</td>"
        strHTML &= " <td>October</td>"
        strHTML &= " <td>November</td>"
        strHTML &= " <td>December</td>"
        strHTML &= " <td>Total</td>"
        strHTML &= " <td>Edit</td>"
        strHTML &= " </tr>"
        strHTML &= " </thead>"
        strHTML &= " <tbody>"

        ' For an empty list the loop body never runs and only the header and empty body are
        ' produced.
        For i = 0 To objData.Count - 1

            strHTML &= " <tr class="" smallText""  >"
            ' The row number is the list position plus one; for example, the first item shows "1
            ' .".
            strHTML &= " <td style=""  text-align:center;"" >" & CStr(i + 1) & " .</td>"
            ' The branch name is HTML-encoded before it is placed in the cell.
            strHTML &= " <td style=""  text-align:left;"" >" & Server.HtmlEncode(objData(i).ProductLevelName) & " </td>"

            ' A row becomes editable only when its ID matches and the URL also carries
            ' Action=update, both of which the Edit link below supplies.
            If objData(i).ProductLevelID = CDbl(Request.Params("shopID")) And Request.Params("Action") = "update" Then

                ' The input names txtTarget1 to txtTarget12 are exactly the form keys the Save
                ' block in Page_Load reads, month N as txtTargetN, so renaming either side breaks
                ' saving; each box is prefilled with the current target.
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget1""  name=""txtTarget1""  value=""" & CStr(objData(i).January) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget2""  name=""txtTarget2""  value=""" & CStr(objData(i).February) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget3""  name=""txtTarget3""  value=""" & CStr(objData(i).March) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget4""  name=""txtTarget4""  value=""" & CStr(objData(i).April) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget5""  name=""txtTarget5""  value=""" & CStr(objData(i).May) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget6""  name=""txtTarget6""  value=""" & CStr(objData(i).June) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget7""  name=""txtTarget7""  value=""" & CStr(objData(i).July) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget8""  name=""txtTarget8""  value=""" & CStr(objData(i).August) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget9""  name=""txtTarget9""  value=""" & CStr(objData(i).September) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget10""  name=""txtTarget10""  value=""" & CStr(objData(i).October) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget11""  name=""txtTarget11""  value=""" & CStr(objData(i).November) & """  style="" width:100%""  /></td>"
                strHTML &= " <td style=""text-align:right;"" ><input class=""smalltext""  type=""text""  id="" txtTarget12""  name=""txtTarget12""  value=""" & CStr(objData(i).December) & """  style="" width:100%""  /></td>"
                ' The total stays read-only while editing and shows the value from objData, so it
                ' reflects new figures only after the save reloads the page.
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).TotalTarget) & " </td>"
                ' The names and values update=Save and cancel=Cancel are what Page_Load matches in
                ' Request.Form; because the value is also the caption, changing a caption changes
                ' what is matched.
                strHTML &= " <td style=""text-align:center;"" ><input type=""submit""  name=""update""  value=""Save""  style="" font-size:11px;"" ><input type=""submit""  name=""cancel""  value=""Cancel""  style="" font-size:11px;"" ></td>"

            Else

                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).January) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).February) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).March) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).April) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).May) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).June) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).July) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).August) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).September) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).October) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).November) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).December) & " </td>"
                strHTML &= " <td style=""text-align:right;"" >" & CStr(objData(i).TotalTarget) & " </td>"
                ' Links back to this page with Action=update and the row's ID as shopID, which
                ' selects the editable row above and gives Save its branch.
                strHTML &= " <td style=""text-align:center;"" ><a href="" TargetSale.aspx?Action=update&shopID=" & CStr(objData(i).ProductLevelID) & """ >Edit</a></td>"
            End If


            strHTML &= " </tr>"

        Next

        strHTML &= " </tbody>"
        strHTML &= " </table>"

        ' Replaces the container's content in one assignment, so any earlier table is discarded.
        myTable.InnerHtml = strHTML

    End Sub

#End Region

#Region "TargetYear"

    ''' <summary>
    ''' Fills ddlTargetYear from objDDL.Year, passing the language ID from Session(" LangID") and 3.
    ''' Each entry's Text becomes the caption and its Value, as a string, the item value. Items are
    ''' appended without clearing the list, and Page_Load calls this only on first load.
    ''' </summary>
    Public Sub TargetYear()

        Dim i As Integer
        Dim objDDLData As List(Of DropDownListDate_Data)

        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Load ddlTargetYear
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        objDDLData = objDDL.Year(CInt(Session(" LangID")), 3)
        ' An empty result adds nothing and leaves the dropdown without year entries.
        If objDDLData.Count > 0 Then
            For i = 0 To objDDLData.Count - 1
                ' A fresh ListItem is created per entry so each added item is a separate object.
                Dim ddlItem As New ListItem()
                ddlItem.Text = objDDLData(i).Text
                ddlItem.Value = CStr(objDDLData(i).Value)
                ddlTargetYear.Items.Add(ddlItem)
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Closes the connection opened in Page_Load at the end of the request.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Runs after Page_Load on a postback that changes the year. Page_Load skips its first-load
    ''' block on postbacks, so this handler is what redraws the table for the new year.
    ''' </summary>
    Protected Sub ddlTargetYear_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlTargetYear.SelectedIndexChanged

        ' Queries the newly selected year with the same arguments Page_Load uses on first load.
        Dim objSaleReports As List(Of TargetSale_Data) = ClsSaleReports.TargetSale(objDB, objCnn, -1, CInt(ddlTargetYear.SelectedValue))

        GenarateGridView(objSaleReports)

        ' Keeps the session year in step with the dropdown, so a following Edit link opens this
        ' same year.
        Session("targetYear") = ddlTargetYear.SelectedValue

    End Sub

End Class
