Imports System.ComponentModel
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Linq
Imports System.Reflection

Public Class Theatre_THAjaxRequest
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page-wide GenFunction. TH_GetBookingStatusDetails uses it to parse and format dates, and
    ''' TH_GetTaxes uses it to log errors. The availability checks declare a local variable with the
    ''' same name, which hides this field inside those methods.
    ''' </summary>
    Private objGenFun As New GenFunction

    ''' <summary>
    ''' Prepares the search text for use as the replacement argument of Regex.Replace in every
    ''' picker list. It HTML-encodes first, so typed markup shows as text. It then doubles each
    ''' dollar sign, because Regex.Replace reads $ in a replacement as a group reference. For a
    ''' search of "a$1" the replacement becomes "a$$1", which prints "a$1" literally instead of
    ''' inserting group 1. A Nothing value is treated as an empty string.
    ''' </summary>
    Private Shared Function HighlightText(ByVal value As String) As String
        Return System.Web.HttpUtility.HtmlEncode(If(value, "")).Replace("$", "$$")
    End Function

    ''' <summary>
    ''' Encodes a value for the inside of a single-quoted JavaScript string that itself sits inside
    ''' a double-quoted onclick attribute. JavaScript escaping runs first, so quotes and backslashes
    ''' are escaped for the script. Attribute encoding runs second, so the browser's attribute
    ''' decoding hands the script exactly the escaped text.
    ''' </summary>
    Private Shared Function ScriptArg(ByVal value As String) As String
        Return System.Web.HttpUtility.HtmlAttributeEncode(System.Web.HttpUtility.JavaScriptStringEncode(value))
    End Function

    ''' <summary>
    ''' Entry point for every AJAX call to this page. It first rejects callers with no UserCode in
    ''' session, then routes on RequestType to a single handler, and that handler writes its own
    ''' HTML fragment to the response. Len of a missing session item is 0, so an absent or empty
    ''' UserCode gets the plain text "Session Expired." and no handler runs.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Len(Session.Item("UserCode")) <= 0 Then
            Response.Write("Session Expired.")
            Exit Sub
        End If

        ' Request(...) searches the query string, form, cookies and server variables and returns
        ' Nothing for a missing key. Handlers therefore receive Nothing for any parameter the
        ' client omitted. Their Optional defaults apply only when an argument is left out of the
        ' call, never when Nothing is passed, so each handler must cope with Nothing itself.
        Try

            ' An unknown or missing RequestType matches no case, so the response body stays empty.
            ' Two keys, TH-GetDiagnosis and TH-GetSurgeryName, use a hyphen where the others use
            ' an underscore, and the client must send them exactly as written.
            ' TH_GetSurgSpeciality is routed to TH_SurgSpeciality, which reads more request values
            ' on its own.
            Select Case Request("RequestType")
                Case "TH_PickMedicalStores"
                    TH_PickMedicalStores(Request("searchval"))
                Case "TH_ProCastegories"
                    TH_ProCastegories(Request("searchval"), Request("sndr"))
                Case "SetOutLet"
                    SetOutLet(Request("outlet"))
                Case "TH_Theater"
                    TH_Theater(Request("Word"))
                Case "TH_TheaterTable"
                    TH_Theatertables(Request("Word"), Request("ThCode"))
                Case "TH_GetDoctorsListByType"
                    TH_GetDoctorsListByType(Request("DocType"), Request("SelDocCode"), Request("Word"), Request("Ctrl"))
                Case "TH_GetNursesForTheatre"
                    TH_GetNursesForTheatre(Request("Word"), Request("SelNurseID"), Request("NurseType"))
                Case "TH_GetOtherStaffForTheatre"
                    TH_GetOtherStaffForTheatre(Request("Word"), Request("SelStaffID"))
                Case "LoadTheatreBooking"
                    LoadTheatreBooking()
                Case "TH_GetRoomCat"
                    TH_GetRoomCat(Request("Word"))
                Case "TH_GetSurgSpeciality"
                    TH_SurgSpeciality(Request("Word"))
                Case "TH_GetEquipmentsByType"
                    TH_GetEquipmentsByType(Request("EquipType"), Request("SelEquipmentCode"), Request("Word"))
                Case "TH_GetOtherProcedures"
                    TH_GetOtherProcedures(Request("Word"), Request("RcCode"), Request("schemecode"), Request("insured"), Request("insno"))
                Case "TH-GetDiagnosis"
                    TH_GetDiagnosis(Request("sWord"), Request("sTxtId"))
                Case "OTBookingStatus"
                    TH_GetBookingStatusDetails(Request("From"), Request("To"), Request("Theatre"), Request("Checked"))
                Case "ApprovalCount"
                    TH_GetApprovalCount()
                Case "TH_GetDocAvailability"
                    TH_GetDocAvailability(Request("DoCode"), Request("TbSlNo"))
                Case "TH_GetAnaesAvailability"
                    TH_GetAnaesAvailability(Request("DoCode"), Request("TbSlNo"))
                Case "TH_GetScrubNursesAvailability"
                    TH_GetScrubNursesAvailability(Request("NrSlNo"), Request("TbSlNo"))
                Case "TH_GetCirculatoryNursesAvailability"
                    TH_GetCirculatoryNursesAvailability(Request("NrSlNo"), Request("TbSlNo"))
                Case "TH_GetEquipmentAvailability"
                    TH_GetEquipmentAvailability(Request("EqCode"), Request("TbSlNo"))
                Case "TH_GetDiscountAthority"
                    TH_GetDiscountAthority(Request("ctrl"), Request("Word"))
                Case "TH-GetSurgeryName"
                    TH_GetSurgeryName(Request("SurType"), Request("Word"), Request("Ctrl"))
                Case "TH_GetUsers"
                    TH_GetUsers(Request("Word"))
                Case "TH_Remark"
                    TH_Remarks(Request("Word"))
                Case "TH_GetDoctorsListByDepartment"
                    TH_GetDoctorsListByDepartment(Request("DocType"), Request("SelDocCode"), Request("Word"), Request("Txid"))
                Case "TH_GetTaxes"
                    TH_GetTaxes(Request("Word"), Request("controlId"))
                Case "TH_MajorComplications"
                    TH_MajorComplications()
            End Select

        Catch ex As Exception
            ' Every handler except TH_GetApprovalCount catches its own errors, so this catch
            ' mainly sees failures from that one. It passes the message, the exception and the raw
            ' request URL to AddToLogFile and writes nothing to the client.
            Dim objGF As New GenFunction

            objGF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#Region "Fetching definition"

    ''' <summary>
    ''' Builds the surgery picker list. Each entry calls InsertSurgeryName with the description,
    ''' surgery code, hours, e-claim code, sub-type code and name, alias and the caller's control
    ''' id, and the visible text highlights the search term. A Nothing SurType makes SurType.Trim
    ''' throw; that error is caught and logged, and nothing is written.
    ''' </summary>
    Private Sub TH_GetSurgeryName(Optional ByVal SurType As String = "", Optional ByVal SearchVal As String = "", Optional ByVal Ctrl As String = "")
        Dim tb As New DataTable
        Dim objBase As Cylaza.Mediware.CAS.Domain.IPSurgeryRequestBLL
        Dim strBuilder As New StringBuilder
        objBase = New Cylaza.Mediware.CAS.Domain.IPSurgeryRequestBLL
        Try
            Dim SearchValue As String = ""
            ' Regex.Escape rejects Nothing, so the search text is normalised to an empty string
            ' before it is used for highlighting. With an empty search, the empty pattern matches
            ' between every pair of characters and inserts empty red spans. These render as the
            ' plain description.
            If Not IsNothing(SearchVal) Then
                SearchValue = SearchVal
            End If
            ' The hospital code comes from the session and the trimmed surgery type from the
            ' request. The trailing False and empty string are fixed arguments for every call from
            ' this picker.
            tb = objBase.GetSurgeryNameByType(SurType.Trim, SearchValue, Session("HoCode").ToString, False, "")
            Dim SubType As String = ""
            Dim SubTypeName As String = ""
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    ' A row without ST_CODE gets an empty sub-type code and name, and both are
                    ' passed to InsertSurgeryName as empty strings.
                    If Not IsDBNull(dRow("ST_CODE")) Then
                        SubType = dRow("ST_CODE")
                        ' The surgery type table is fetched again for every row that has a
                        ' sub-type. Select is also evaluated twice per row: once to test for a
                        ' match and once to read the first match's STC_DESC. A code absent from
                        ' that table leaves the sub-type name empty, but the code itself is still
                        ' passed.
                        Dim dt As DataTable = New Cylaza.Mediware.CAS.Domain.IPSurgeryRequestBLL().GetSurgeryType("")
                        If dt.Select("[ST_CODE]='" + SubType + "'").Count > 0 Then
                            SubTypeName = dt.Select("[ST_CODE]='" + SubType + "'")(0)("STC_DESC")
                        Else
                            SubTypeName = ""
                        End If
                    Else
                        SubType = ""
                        SubTypeName = ""
                    End If

                    ' Rows with an e-claim code show it in brackets before the description, as in
                    ' "(ABC) Appendectomy", and the search term is highlighted across both. Rows
                    ' without one show the description alone. In both forms the description match
                    ' ignores case but the alias match does not. Typing "lap" therefore highlights
                    ' "Laparoscopy" in the description but not "Laparoscopic" in the alias.
                    ' Because the replacement is the typed text, a case-insensitive hit is shown
                    ' in the user's casing: "Lap" displays as "lap".
                    If Not IsDBNull(dRow("SRC_ECLAIMCODE")) Then
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertSurgeryName('" & ScriptArg(dRow("SRC_DESC").ToString) & "','" & dRow("SR_CODE") & "','" & dRow("SRN_HOURS") & "','" & dRow("SRC_ECLAIMCODE") & "','" & SubType & "','" & ScriptArg(SubTypeName) & "','" & ScriptArg(dRow("SRC_ALIAS").ToString) & "','" & ScriptArg(Ctrl) & "');"">" & (Regex.Replace("(" & dRow("SRC_ECLAIMCODE").ToString + ") " + dRow("SRC_DESC").ToString, Regex.Escape(SearchValue), "<span style='color:red'>" + HighlightText(SearchValue) + "</span>", RegexOptions.IgnoreCase)) & " - <span style='color:#C0C0C1;font-style: italic;'>" & (Regex.Replace(dRow("SRC_ALIAS").ToString, Regex.Escape(SearchValue), "<span style='color:red;'>" + HighlightText(SearchValue) + "</span>")) & "</span></a></li>")
                    Else
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertSurgeryName('" & ScriptArg(dRow("SRC_DESC").ToString) & "','" & dRow("SR_CODE") & "','" & dRow("SRN_HOURS") & "','" & dRow("SRC_ECLAIMCODE") & "','" & SubType & "','" & ScriptArg(SubTypeName) & "','" & ScriptArg(dRow("SRC_ALIAS").ToString) & "','" & ScriptArg(Ctrl) & "');"">" & (Regex.Replace(dRow("SRC_DESC").ToString, Regex.Escape(SearchValue), "<span style='color:red'>" + HighlightText(SearchValue) + "</span>", RegexOptions.IgnoreCase)) & " - <span style='color:#C0C0C1;font-style: italic;'>" & (Regex.Replace(dRow("SRC_ALIAS").ToString, Regex.Escape(SearchValue), "<span style='color:red;'>" + HighlightText(SearchValue) + "</span>")) & "</span></a></li>")
                    End If
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                ' An empty result still produces a one-item list holding a red No Data Found
                ' entry. That entry has no onclick, so clicking it inserts nothing.
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            ' The whole list is written in one call. On an exception the catch below logs and
            ' writes nothing, so the client gets an empty body rather than error text, unlike most
            ' pickers in this page, which write ex.Message.
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Dim objGF As New GenFunction

            objGF.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Store picker. GetStores filters by the search text, and each entry calls InsertStores with
    ''' ST_CODE first and the encoded description second. Searchval goes to Regex.Escape without a
    ''' Nothing check, so a request without searchval fails inside the Try and the exception message
    ''' becomes the response body.
    ''' </summary>
    Private Sub TH_PickMedicalStores(Optional ByVal Searchval As String = "")
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try

            objDatatable = ObjTheater.GetStores(Searchval)

            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    ' Only the description is passed through ScriptArg. The store code is placed
                    ' in the JavaScript string as it comes from the table.
                    objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertStores('" & row("ST_CODE") & "','" & ScriptArg(row("PSC_DESC").ToString) & "');"">" & (Regex.Replace(row("PSC_DESC").ToString, Regex.Escape(Searchval), "<span style='color:red'>" + HighlightText(Searchval) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the chosen outlet in session and writes nothing on success. LoadTheatreBooking
    ''' filters theatres by OutletCode, so this call must happen in the session before the booking
    ''' board is requested. Otherwise Session("OutletCode") is missing, and LoadTheatreBooking fails
    ''' and writes the exception message.
    ''' </summary>
    Private Sub SetOutLet(Optional ByVal outlet As String = "")
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try
            ' An empty or missing outlet leaves every session value as it was. Session.Add
            ' replaces an existing key, so the assignment that follows sets OutletCode to the same
            ' value again, and IndentOutletCode receives the same code under its own key.
            If Len(outlet) > 0 Then

                Session.Add("OutletCode", outlet)
                Session.Item("OutletCode") = outlet
                Session.Item("IndentOutletCode") = outlet
                ' This test fails only for an outlet made of spaces: "  " passes the Len check
                ' above and is stored, but trims to nothing, so no name lookup runs. Otherwise
                ' GetOutlets is called with the trimmed code and type "T", and the first row's
                ' trimmed OUC_DESC becomes IndentOutletName. When no row comes back,
                ' IndentOutletName keeps whatever it held before.
                If Len(Trim(Session.Item("IndentOutletCode"))) > 0 Then
                    Dim dTb As New DataTable
                    dTb = New DialysisBLL().GetOutlets(Trim(Session.Item("IndentOutletCode")), "T")
                    If dTb.Rows.Count > 0 Then
                        Session.Item("IndentOutletName") = Trim(dTb.Rows(0).Item("OUC_DESC"))
                    End If
                End If
            End If
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Theatre picker over GetTheatreDetails filtered by the normalised search text. Ctrl is read
    ''' straight from Request rather than passed in by Page_Load. When it is present, it is encoded
    ''' and added as a third argument to InsertTheater; otherwise InsertTheater gets only TH_CODE
    ''' and the description.
    ''' </summary>
    Private Sub TH_Theater(Optional ByVal Searchval As String = "")
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try
            Dim SearchValue As String = ""
            If Not IsNothing(Searchval) Then
                SearchValue = Searchval
            End If
            objDatatable = ObjTheater.GetTheatreDetails(SearchValue)

            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    If Not IsNothing(Request("Ctrl")) Then
                        objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertTheater('" & row("TH_CODE") & "','" & ScriptArg(row("THC_DESC").ToString) & "','" & ScriptArg(Request("Ctrl")) & "');"">" & (Regex.Replace(row("THC_DESC").ToString, Regex.Escape(SearchValue), "<span style='color:red'>" + HighlightText(SearchValue) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                    Else
                        objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertTheater('" & row("TH_CODE") & "','" & ScriptArg(row("THC_DESC").ToString) & "');"">" & (Regex.Replace(row("THC_DESC").ToString, Regex.Escape(SearchValue), "<span style='color:red'>" + HighlightText(SearchValue) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                    End If
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Theatre-table picker, filtered by search text and optionally by theatre code; both are
    ''' normalised from Nothing to empty. Each entry passes the table's OT_CODE and description
    ''' together with its theatre's TH_CODE and description, so one click gives InsertTheaterTable
    ''' both levels.
    ''' </summary>
    Private Sub TH_Theatertables(Optional ByVal Searchval As String = "", Optional ByVal TheatreCode As String = "")
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try
            Dim SearchV As String = ""
            If Not IsNothing(Searchval) Then
                SearchV = Searchval
            End If
            Dim thcode As String = ""
            If Not IsNothing(TheatreCode) Then
                thcode = TheatreCode
            End If
            objDatatable = ObjTheater.GetTheatreTableDetails(SearchV, thcode)

            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertTheaterTable('" & row("OT_CODE") & "','" & ScriptArg(row("OTC_DESC").ToString) & "','" & row("TH_CODE") & "','" & ScriptArg(row("THC_DESC").ToString) & "');"">" & (Regex.Replace(row("OTC_DESC").ToString, Regex.Escape(SearchV), "<span style='color:red'>" + HighlightText(SearchV) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Doctor picker for a booking. DocType "S" makes every entry call InsertSurgenDoctor. Any
    ''' other value, including Nothing, calls InsertAnaesDoctor. Both receive name, DO_CODE,
    ''' speciality and the encoded control id. In the name and speciality, single quotes become \'
    ''' for the JavaScript string.
    ''' </summary>
    Private Sub TH_GetDoctorsListByType(ByVal DocType As String, Optional ByVal SelDocCode As String = "", Optional ByVal SearchVal As String = "", Optional ByVal Control As String = "")
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Try
            ' A missing Ctrl becomes an empty string, so ScriptArg always gets text and the fourth
            ' argument is '' rather than absent.
            If IsNothing(Control) Then Control = ""
            ' The already-selected doctor codes arrive comma-separated, and each comma becomes
            ' quote-comma-quote. "D1,D2" becomes D1','D2, which reads as the list 'D1','D2' once
            ' wrapped in single quotes. A missing SelDocCode is Nothing here, so Replace throws;
            ' the error is caught and its message written.
            SelDocCode = SelDocCode.Replace(",", "','")
            ' The hospital code is passed straight from the session, together with the type, the
            ' expanded selection and the raw search text.
            tb = objBase.GetDoctorsListByType(DocType, Session("HoCode"), SelDocCode, SearchVal)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    If DocType = "S" Then
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertSurgenDoctor('" & dRow("DOC_NAME").Replace("'", "\'") & "','" & dRow("DO_CODE") & "','" & dRow("SPECIALITY").Replace("'", "\'") & "','" & ScriptArg(Control) & "');"">" & (Regex.Replace(dRow("DOC_NAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                    Else
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertAnaesDoctor('" & dRow("DOC_NAME").Replace("'", "\'") & "','" & dRow("DO_CODE") & "','" & dRow("SPECIALITY").Replace("'", "\'") & "','" & ScriptArg(Control) & "');"">" & (Regex.Replace(dRow("DOC_NAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                    End If

                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Room category picker using PAssessmentBLL.GetRoomType with the search text and two empty
    ''' arguments. InsertRoomCategory takes the description first and RC_CODE second. Argument order
    ''' differs between the Insert functions in this page, so each one has to match its client-side
    ''' counterpart.
    ''' </summary>
    Private Sub TH_GetRoomCat(Optional ByVal SearchVal As String = "")
        Dim tb As New DataTable
        Dim objBase As Cylaza.Mediware.CAS.Domain.PAssessmentBLL
        Dim strBuilder As New StringBuilder
        objBase = New Cylaza.Mediware.CAS.Domain.PAssessmentBLL
        Try
            tb = objBase.GetRoomType(SearchVal, "", "")
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertRoomCategory('" & ScriptArg(dRow("RCC_DESC").ToString) & "','" & dRow("RC_CODE") & "');"">" & (Regex.Replace(dRow("RCC_DESC").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Nurse picker. SelNurseID gets the same comma expansion as the doctor codes before
    ''' GetNursesForTheatre is called. NurseType is not part of the query; it is only encoded and
    ''' passed through as InsertNurse's third argument, so one query serves every NurseType value.
    ''' </summary>
    Private Sub TH_GetNursesForTheatre(Optional ByVal SearchVal As String = "", Optional ByVal SelNurseID As String = "", Optional ByVal NurseType As String = "")
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Try
            SelNurseID = SelNurseID.Replace(",", "','")
            tb = objBase.GetNursesForTheatre(SearchVal, SelNurseID)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    ' Only NR_NAME has its quotes escaped. NR_SLNO is placed in the call as it
                    ' comes from the table.
                    strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertNurse('" & dRow("NR_NAME").Replace("'", "\'") & "','" & dRow("NR_SLNO") & "','" & ScriptArg(NurseType) & "');"">" & (Regex.Replace(dRow("NR_NAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Other-staff picker. Selected staff ids are expanded like the doctor codes, and each entry
    ''' passes USERNAME and US_CODE to InsertOtherStaff.
    ''' </summary>
    Private Sub TH_GetOtherStaffForTheatre(Optional ByVal SearchVal As String = "", Optional ByVal SelStaffID As String = "")
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Try
            SelStaffID = SelStaffID.Replace(",", "','")
            tb = objBase.GetOtherStaffs(SearchVal, SelStaffID)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertOtherStaff('" & dRow("USERNAME").Replace("'", "\'") & "','" & dRow("US_CODE") & "');"">" & (Regex.Replace(dRow("USERNAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Equipment picker scoped by equipment type and the session's HoCode, with the selected codes
    ''' expanded as for doctors. Each entry passes EQ_NAME, EQ_CODE and EQ_TYPE to InsertEquipments.
    ''' Quotes are escaped in the name and type.
    ''' </summary>
    Private Sub TH_GetEquipmentsByType(ByVal EquipType As String, Optional ByVal SelEquipmentCode As String = "", Optional ByVal SearchVal As String = "")
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Try
            SelEquipmentCode = SelEquipmentCode.Replace(",", "','")
            tb = objBase.GetEquipmentsByType(EquipType, Session("HoCode"), SelEquipmentCode, SearchVal)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertEquipments('" & dRow("EQ_NAME").Replace("'", "\'") & "','" & dRow("EQ_CODE") & "','" & dRow("EQ_TYPE").Replace("'", "\'") & "');"">" & (Regex.Replace(dRow("EQ_NAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the empty booking board for the current outlet. Each theatre gets one block with a
    ''' 24-hour ruler, a matching row of grid cells that ends in the rotated theatre name, and a
    ''' list of that theatre's tables. No booking data is read here. Both OutletCode and HoCode must
    ''' be in session; otherwise ToString on Nothing throws and the exception text becomes the
    ''' response.
    ''' </summary>
    Private Sub LoadTheatreBooking()
        Dim strBuilder As New StringBuilder

        Dim i As Integer
        Dim lsthours As Integer = 24

        Try
            strBuilder.Clear()

            strBuilder.AppendLine("<div id='OuterBookingDiv'>")

            Dim objTheaterBLL As New TheaterBLL
            ' GetTheatreDetails is called with an empty search and then narrowed in memory by the
            ' filter below, rather than by passing the outlet to the query.
            Dim dtTheaters As DataTable = objTheaterBLL.GetTheatreDetails("")

            Dim OutletCode = Session("OutletCode").ToString.Trim
            Dim hoCode As String = Session("HoCode").ToString.Trim

            ' The DataTable expression uses the trimmed session values. A theatre appears only
            ' when both its OU_CODE and MH_CODE match, and blocks come out sorted by THC_DESC.
            For Each dr As DataRow In dtTheaters.Select("OU_CODE='" & OutletCode & "' AND MH_CODE='" & hoCode & "'", "THC_DESC ASC")

                strBuilder.AppendLine("<div class='cssTheatreDiv LGShadow'>")
                ' Ruler for time measurements!
                strBuilder.AppendLine("<div class='cssRuler LGShadow'>")
                ' One ruler cell per hour. The "0#" format pads to two digits and the rest of the
                ' pattern is literal text. Hours 0 to 11 print 00 AM to 11 AM, hour 12 prints 12
                ' Noon, and hours 13 to 23 print 01 PM to 11 PM because 12 is subtracted first.
                ' For example, hour 15 prints 03 PM.
                For i = 0 To lsthours - 1
                    strBuilder.AppendLine("<div class='vertical-line w24'>" & _
                    "<span class='RulerText'>")
                    If (i < 12) Then
                        strBuilder.AppendLine(Format(i, "0# AM"))
                    ElseIf i = 12 Then
                        strBuilder.AppendLine(Format(i, "0# Noon"))
                    Else
                        strBuilder.AppendLine(Format(i - 12, "0# PM"))
                    End If
                    strBuilder.AppendLine("</span></div>")
                Next
                ' The cell after the 24 hours carries an Enlarge(this) click handler defined on
                ' the client.
                strBuilder.AppendLine("<div onclick='Enlarge(this);' class='EndCell'></div>")
                strBuilder.AppendLine("</div>")

                ' A second row of 24 cells uses the same w24 width class as the ruler, so each
                ' grid cell sits under its hour label.
                strBuilder.AppendLine("<div class='cssXRuler'>")
                For i = 0 To lsthours - 1
                    strBuilder.AppendLine("<div class='verticalXline w24'></div>")
                Next
                ' Theatre Name div at the end of XRuler..
                strBuilder.AppendLine("<div class='EndXCell'><div class='rotate THTitle'>" & dr("THC_DESC").ToString.Trim & "</div></div>")
                strBuilder.AppendLine("</div>")

                strBuilder.AppendLine("<div class='cssTablesHolder'>")

                ' Tables are fetched per theatre using its trimmed TH_CODE and an empty search.
                ' Select with no filter then returns every row, so each table name gets its own
                ' div.
                Dim dtTables As DataTable = New TheaterBLL().GetTheatreTableDetails("", dr("TH_CODE").ToString.Trim)
                For Each dr1 As DataRow In dtTables.Select
                    strBuilder.AppendLine("<div class='cssTable'>")
                    strBuilder.AppendLine("<div class='cssTableName'>" & dr1("OTC_DESC").ToString.Trim & "</div>")

                    strBuilder.AppendLine("</div>")
                Next
                strBuilder.AppendLine("</div>") '.cssTablesHolder
                strBuilder.AppendLine("</div>") '.cssTheatreDiv
            Next
            strBuilder.AppendLine("</div>")
            Response.Write(strBuilder.ToString)

        Catch ex As Exception
            Response.Write(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Role picker for surgeons or anaesthesiologists, built from a fixed in-memory table rather
    ''' than the database. SurgType "SR" from the request yields the surgeon roles; any other value
    ''' yields the anaesthesiologist roles; both lists end with None. These codes are the ones
    ''' GetTypeDescription translates and the booking report filters on.
    ''' </summary>
    Private Sub TH_SurgSpeciality(ByVal Word As String)
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Try
            tb.Columns.Add("Speciality")
            tb.Columns.Add("SpecialityCode")
            If Request("SurgType") = "SR" Then
                Dim dRow As DataRow
                dRow = tb.NewRow
                dRow("Speciality") = "Chief Surgeon"
                dRow("SpecialityCode") = "CHEIFSURG"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "Assistant Surgeon01"
                dRow("SpecialityCode") = "ASTSURG01"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "Assistant Surgeon02"
                dRow("SpecialityCode") = "ASTSURG02"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "Assistant Surgeon03"
                dRow("SpecialityCode") = "ASTSURG03"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "Guest Surgeon"
                dRow("SpecialityCode") = "GUSTSURG"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "None"
                dRow("SpecialityCode") = "NONE"
                tb.Rows.Add(dRow)

            Else
                Dim dRow As DataRow
                dRow = tb.NewRow
                dRow("Speciality") = "First Anaesthesiologist"
                dRow("SpecialityCode") = "FIRSTANAS"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "Second Anaesthesiologist"
                dRow("SpecialityCode") = "SECONDANAS"
                tb.Rows.Add(dRow)

                dRow = tb.NewRow
                dRow("Speciality") = "None"
                dRow("SpecialityCode") = "NONE"
                tb.Rows.Add(dRow)
            End If
            ' AcceptChanges marks the added rows as unchanged. Select still sees them, since it
            ' returns current rows.
            tb.AcceptChanges()
            Dim Filterqry As String = ""
            ' An empty Word leaves the filter empty, and Select("") returns every row. Otherwise
            ' quotes in Word are doubled so they stay inside the LIKE literal. DataTable
            ' comparisons ignore case by default, so "assist" matches all three Assistant rows. A
            ' Word of Nothing makes Word.Trim throw, and the exception message is written.
            If Word.Trim.Length > 0 Then
                Filterqry = "[Speciality] like '%" & Word.Replace("'", "''") & "%'"
            End If
            ' CopyToDataTable throws on an empty row set, which is why the count is checked first.
            ' The filter is evaluated twice, once for the check and once for the loop. Entries
            ' call InsertSpecilaity with the role name and code plus the CtrlId, HidCtrlId and
            ' SurgType request values, each encoded.
            If tb.Select(Filterqry).Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Select(Filterqry).CopyToDataTable.Rows
                    strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertSpecilaity('" & dRow("Speciality").Replace("'", "\'") & "','" & dRow("SpecialityCode") & "','" & ScriptArg(Request("CtrlId")) & "','" & ScriptArg(Request("HidCtrlId")) & "','" & ScriptArg(Request("SurgType")) & "');"">" & (Regex.Replace(dRow("Speciality").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Procedure picker priced for a room category, scheme and insurance context. Each entry calls
    ''' InsertProcedures with fifteen column values in a fixed order, from PDC_DESC through
    ''' SRN_TAXSPLITPER, and that order must match the client's parameter list. The default "N" for
    ''' insured applies only when the argument is omitted, and Page_Load always passes the request
    ''' value.
    ''' </summary>
    Private Sub TH_GetOtherProcedures(ByVal Word As String, Optional ByVal rccode As String = "", Optional ByVal sccode As String = "", Optional ByVal insured As String = "N", Optional ByVal insno As String = "")
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New TheaterBLL
        Try
            ' The second argument is always empty from this page. The remaining arguments are the
            ' request values unchanged.
            tb = objBase.GetOtherProcedures(Word, "", rccode, sccode, insured, insno)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                Dim CptCode As String
                Dim RateEdit As String
                For Each dRow As DataRow In tb.Rows


                    ' CPT_CODE and RATEEDIT are the only columns checked for DBNull. A null
                    ' becomes an empty string, so RateEdit is passed as '' and the CPT suffix is
                    ' left out of the text.
                    If Not IsDBNull(dRow("CPT_CODE")) Then
                        CptCode = dRow("CPT_CODE").ToString.Trim
                    Else
                        CptCode = ""
                    End If
                    If Not IsDBNull(dRow("RATEEDIT")) Then
                        RateEdit = dRow("RATEEDIT").ToString.Trim
                    Else
                        RateEdit = ""
                    End If

                    ' Row colour reflects insurance. insstatus "Y" with ApprovalReq "Y" gives the
                    ' violet background rgb(193,171,255). insstatus "Y" without it gives
                    ' rgb(255,193,171). Any other status, or a null one, gets no background. The
                    ' onclick and the visible text are identical in all four branches, so a change
                    ' to one must be copied to the others.
                    If Not IsDBNull(dRow("insstatus")) Then
                        If dRow("insstatus") = "Y" Then
                            If dRow("ApprovalReq") = "Y" Then
                                ' When a CPT code is present, it is appended in grey brackets and
                                ' highlighted too, so a search by code shows where it matched. IIf
                                ' evaluates both branches, so the highlight on an empty CPT code
                                ' is still computed and then discarded.
                                strBuilder.AppendLine("<li style ='background-color :rgb(193,171,255) ;'><a href=""javascript:void(0)"" onclick=""javascript:InsertProcedures('" & dRow("PDC_DESC").Replace("'", "\'") & "','" & dRow("PD_CODE") & "','" & dRow("PDC_HOUR") & "','" & dRow("PDC_MINHOUR") & "','" & dRow("Rate") & "','" & dRow("EQUIPMENT") & "','" & dRow("Rate1") & "','" & dRow("Discper") & "','" & dRow("copayper") & "','" & RateEdit & "','" & dRow("insstatus") & "','" & dRow("taxdesc") & "' , '" & dRow("TAXPER") & "', '" & dRow("TAXCODE") & "' , '" & dRow("SRN_TAXSPLITPER") & "');"">" & (Regex.Replace(dRow("PDC_DESC").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & IIf(String.IsNullOrEmpty(CptCode), "", "<span style='color:gray'> (" & (Regex.Replace(CptCode, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & ")</span>") & "</a></li>")
                            Else
                                strBuilder.AppendLine("<li style ='background-color :rgb(255,193,171) ;'><a href=""javascript:void(0)"" onclick=""javascript:InsertProcedures('" & dRow("PDC_DESC").Replace("'", "\'") & "','" & dRow("PD_CODE") & "','" & dRow("PDC_HOUR") & "','" & dRow("PDC_MINHOUR") & "','" & dRow("Rate") & "','" & dRow("EQUIPMENT") & "','" & dRow("Rate1") & "','" & dRow("Discper") & "','" & dRow("copayper") & "','" & RateEdit & "','" & dRow("insstatus") & "','" & dRow("taxdesc") & "' , '" & dRow("TAXPER") & "', '" & dRow("TAXCODE") & "' , '" & dRow("SRN_TAXSPLITPER") & "');"">" & (Regex.Replace(dRow("PDC_DESC").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & IIf(String.IsNullOrEmpty(CptCode), "", "<span style='color:gray'> (" & (Regex.Replace(CptCode, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & ")</span>") & "</a></li>")
                            End If
                        Else
                            strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertProcedures('" & dRow("PDC_DESC").Replace("'", "\'") & "','" & dRow("PD_CODE") & "','" & dRow("PDC_HOUR") & "','" & dRow("PDC_MINHOUR") & "','" & dRow("Rate") & "','" & dRow("EQUIPMENT") & "','" & dRow("Rate1") & "','" & dRow("Discper") & "','" & dRow("copayper") & "','" & RateEdit & "','" & dRow("insstatus") & "','" & dRow("taxdesc") & "' , '" & dRow("TAXPER") & "', '" & dRow("TAXCODE") & "' , '" & dRow("SRN_TAXSPLITPER") & "');"">" & (Regex.Replace(dRow("PDC_DESC").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & IIf(String.IsNullOrEmpty(CptCode), "", "<span style='color:gray'> (" & (Regex.Replace(CptCode, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & ")</span>") & "</a></li>")
                        End If
                    Else
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertProcedures('" & dRow("PDC_DESC").Replace("'", "\'") & "','" & dRow("PD_CODE") & "','" & dRow("PDC_HOUR") & "','" & dRow("PDC_MINHOUR") & "','" & dRow("Rate") & "','" & dRow("EQUIPMENT") & "','" & dRow("Rate1") & "','" & dRow("Discper") & "','" & dRow("copayper") & "','" & RateEdit & "','" & dRow("insstatus") & "','" & dRow("taxdesc") & "' , '" & dRow("TAXPER") & "', '" & dRow("TAXCODE") & "' , '" & dRow("SRN_TAXSPLITPER") & "');"">" & (Regex.Replace(dRow("PDC_DESC").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & IIf(String.IsNullOrEmpty(CptCode), "", "<span style='color:gray'> (" & (Regex.Replace(CptCode, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & ")</span>") & "</a></li>")
                    End If
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Diagnosis picker. The search word is upper-cased for GetDiagnosisForRequest, but
    ''' highlighting uses the original form with case ignored. "fever" therefore still marks "FEVER"
    ''' in a description, displayed as "fever" because the replacement is the typed text. Entries
    ''' pass ICC_DESC, IC_CODE, ICC_VERSION and the caller's text box id to InsertDiagnosis.
    ''' </summary>
    Private Sub TH_GetDiagnosis(ByVal sWord As String, ByVal txtid As String)
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Try
            tb = New TheaterBLL().GetDiagnosisForRequest(sWord.ToUpper)
            ' Unlike the other pickers, the single list wrapper is opened before the row check and
            ' closed after it, so the empty case shares it.
            strBuilder.AppendLine("<Ul>")
            If tb.Rows.Count > 0 Then


                For Each dRow As DataRow In tb.Rows
                    strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertDiagnosis('" & dRow("ICC_DESC").Replace("'", "\'") & "','" & dRow("IC_CODE") & "','" & dRow("ICC_VERSION") & "','" & ScriptArg(txtid) & "');"">" & (Regex.Replace(dRow("ICC_DESC").ToString, Regex.Escape(sWord), "<span style='color:red'>" + HighlightText(sWord) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
            Else
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
            End If
            strBuilder.AppendLine("</Ul>")
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub


#End Region

#Region "Theatre Book Initiate"
    ''' <summary>
    ''' Booking status report for a theatre and date range, returned as one HTML table. Bookings are
    ''' grouped under a bold row per distinct TheatreDesc and numbered with one running serial
    ''' across all groups. When checked is "1", each booking gets a second row listing surgeons,
    ''' anaesthesiologists, nurses and staff, equipment and diagnoses. Those details come from one
    ''' GetAnaestAndSurgensForBookingInfo call per group and are split per booking with Select on
    ''' TB_SLNO.
    ''' </summary>
    Private Sub TH_GetBookingStatusDetails(ByVal fromDate As String, ByVal toDate As String, ByVal theatre As String, ByVal checked As String)
        Dim dtStatus As New DataTable
        Dim htmlBuilder As New StringBuilder
        Dim startDate As DateTime
        Dim endDate As DateTime

        Try
            ' Both ends of the range are converted by ConvertToDate with the dd/MM/yyyy pattern,
            ' into startDate and endDate, before the main query runs.
            objGenFun.ConvertToDate(fromDate, startDate, "dd/MM/yyyy")

            objGenFun.ConvertToDate(toDate, endDate, "dd/MM/yyyy")
            dtStatus = New TheaterBLL().GetOTBookingStatusMainDetails(theatre, startDate, endDate)


            ' The header defines nine columns: Sl#, Date, Duration, Patient#, Patient, Surgery,
            ' Anesthesia, Remarks and Surgery Type. Every row below is built with nine td elements
            ' to match.
            htmlBuilder.AppendLine("    <table width='100%' border='0' cellspacing='0' cellpadding='0' class='CommonTable datatable' style='padding:0px;margin-top:0px'  id='tblList' >")

            htmlBuilder.AppendLine("    <thead>")


            htmlBuilder.AppendLine("    <tr>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:5% !important'> Sl# </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:10% !important'> Date </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:10% !important'> Duration </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:10% !important'>  Patient# </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:10% !important'> Patient </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:15% !important'> Surgery </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:10% !important'> Anesthesia </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:20% !important'> Remarks </th>")
            htmlBuilder.AppendLine("    <th style='white-space: initial;width:10% !important'> Surgery Type </th>")
            htmlBuilder.AppendLine("   </tr>")

            htmlBuilder.AppendLine("     </thead>")
            htmlBuilder.AppendLine("     <tbody >")

            Dim slno As Integer = 0
            Dim i As Integer = 0
            ' ToTable(True, "TheatreDesc") yields one row per distinct theatre description, and
            ' that drives the group loop. Each group's bookings are then selected back from
            ' dtStatus by description.
            Dim dv As New DataView(dtStatus)
            Dim tempTable As DataTable = Nothing
            If Not IsNothing(dv) Then
                tempTable = dv.ToTable(True, "TheatreDesc")
                Dim tbslno As String = ""
                Dim tb As DataTable
                Dim tb1 As DataTable
                i = 0
                For Each row As DataRow In tempTable.Rows
                    Dim dtr() As DataRow
                    dtr = dtStatus.Select("TheatreDesc = '" & row("TheatreDesc") & "'")
                    htmlBuilder.AppendLine("<tr>")

                    ' The group caption spans all nine columns. The eight hidden cells after it
                    ' bring the row to nine td elements, the same count as the header.
                    htmlBuilder.AppendLine("<td style='white-space: initial' class='TAL' colspan='9'> <b>" & row("TheatreDesc") & "</b></td>")
                    htmlBuilder.AppendLine("<td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td><td style='display:none;white-space: initial'></td>")
                    htmlBuilder.AppendLine("</tr>")
                    tb = New DataTable
                    Dim k As Integer = 0
                    For Each dRow As DataRow In dtr
                        ' Booking serials are collected as a quoted, comma-separated list such as
                        ' '5','6'. The counter i is set to zero once before the theatre loop, not
                        ' per theatre, so the list keeps growing. With theatre A holding 5 and 6
                        ' and theatre B holding 9, B's call receives '5','6','9'. The Selects on
                        ' TB_SLNO below keep each booking's details to its own rows.
                        If (i = 0) Then
                            tbslno = "'" & dRow("TbSlno") & "'"
                            i = i + 1
                        Else
                            tbslno = tbslno + "," + "'" & dRow("TbSlno") & "'"
                        End If
                    Next
                    ' One call per group fetches staff, equipment and diagnosis rows for all
                    ' listed bookings, using the trimmed session HoCode. Every per-booking Select
                    ' below reads from this table.
                    tb = New TheaterBLL().GetAnaestAndSurgensForBookingInfo(Trim(Session("HoCode")), tbslno)

                    For Each dRow As DataRow In dtr
                        ' slno counts bookings across all groups, so numbering continues from one
                        ' theatre to the next. It is also what decides whether the empty-report
                        ' row is written after the loops.
                        slno = slno + 1
                        htmlBuilder.AppendLine("<tr>")
                        htmlBuilder.AppendLine("<td style='white-space: initial;width:5% !important'>" & slno & "</td>")
                        ' The Date column shows date and time through GetDateString with
                        ' dd/MM/yyyy hh:mm tt, so a 14:30 booking shows 02:30 PM in the time part.
                        ' Duration is the Hours value followed by "Hrs".
                        htmlBuilder.AppendLine("<td style='white-space: initial;width:10% !important'>" & objGenFun.GetDateString(dRow("BookDate"), "dd/MM/yyyy hh:mm tt") & "</td>")

                        htmlBuilder.AppendLine("<td style='white-space: initial;width:10% !important'>" & dRow("Hours") & "Hrs</td>")

                        htmlBuilder.AppendLine("<td style='white-space: initial;width:10% !important'>" & dRow("PatientNo") & "</td>")

                        ' Patient name and remarks are HTML-encoded. Sex and age follow the name
                        ' as Sex/Age.
                        htmlBuilder.AppendLine("<td style='white-space: initial;width:10% !important' >" & Server.HtmlEncode(dRow("PatientName").ToString) & " " & dRow("Sex") & "/" & dRow("Age") & "</td>")

                        htmlBuilder.AppendLine("<td style='white-space: initial;width:15% !important' >" & dRow("Surgery") & "</td>")

                        htmlBuilder.AppendLine("<td style='white-space: initial;width:10% !important' >" & dRow("AnesthesiaType") & "</td>")

                        htmlBuilder.AppendLine("<td style='white-space: initial;width:20% !important' >" & Server.HtmlEncode(dRow("Remarks").ToString) & "</td>")
                        htmlBuilder.AppendLine("<td style='white-space: initial;width:10% !important' >" & dRow("SurgeryType") & "</td>")

                        htmlBuilder.AppendLine("</tr>")

                        ' The detail row is written only when checked is "1". It starts with four
                        ' hidden cells, and then five visible cells fall under the Patient to
                        ' Surgery Type columns. Each visible cell holds a nested table for one
                        ' kind of detail, keeping the row at nine cells.
                        If Not IsNothing(tb) And checked = "1" Then
                            htmlBuilder.AppendLine("<tr>")
                            htmlBuilder.AppendLine("<td style='display:none;white-space: initial'></td>")
                            htmlBuilder.AppendLine("<td style='display:none;white-space: initial'></td>")
                            htmlBuilder.AppendLine("<td style='display:none;white-space: initial'></td>")
                            htmlBuilder.AppendLine("<td style='display:none;white-space: initial'></td>")

                            htmlBuilder.AppendLine("<td style='vertical-align:top;white-space: initial;word-break:break-all;width:1% !important'><table style='width: 100%;box-sizing:border-box;margin-top: 0px;padding:0px' cellspacing='0' cellpadding='0' class='CommonTable'>")
                            htmlBuilder.AppendLine("<tr><td style='white-space: initial' class='subheads''>Surgeon(s)</td></tr>")
                            ' k numbers the surgeons continuously through the four groups below:
                            ' chief first, then assistants, guests and NONE rows. Each group is
                            ' tested with Count before CopyToDataTable because that call throws on
                            ' an empty row set.
                            k = 0

                            If tb.Select("EmpType='SR' and SurgenType='CHEIFSURG' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='SR' and SurgenType='CHEIFSURG' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable
                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")

                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial !important;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("SurgenName")) Then
                                        ' Names are proper-cased and prefixed with the running
                                        ' number, and the role is shown in brackets through
                                        ' GetTypeDescription. A chief surgeon row therefore reads
                                        ' like "1. Name (Chief Surgeon)".
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("SurgenName"), VbStrConv.ProperCase))
                                    End If

                                    If Not IsDBNull(tb1.Rows(j)("SurgenType")) Then
                                        htmlBuilder.AppendLine("(" & StrConv(GetTypeDescription(tb1.Rows(j)("SurgenType")), VbStrConv.ProperCase) & ")")
                                    End If

                                    htmlBuilder.AppendLine("</td>")

                                    htmlBuilder.AppendLine("</tr>")
                                Next

                            End If

                            ' LIKE '%ASTSURG%' matches ASTSURG01, ASTSURG02 and ASTSURG03
                            ' together, so assistants appear in whatever order tb holds them.
                            ' Numbering continues from the chief surgeons: one chief and two
                            ' assistants give 1, 2, 3.
                            If tb.Select("EmpType='SR' and SurgenType like '%ASTSURG%' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='SR' and SurgenType like '%ASTSURG%' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable

                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")
                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("SurgenName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("SurgenName"), VbStrConv.ProperCase))
                                    End If

                                    If Not IsDBNull(tb1.Rows(j)("SurgenType")) Then
                                        htmlBuilder.AppendLine("(" & StrConv(GetTypeDescription(tb1.Rows(j)("SurgenType")), VbStrConv.ProperCase) & ")")
                                    End If
                                    htmlBuilder.AppendLine("</td>")

                                    htmlBuilder.AppendLine("</tr>")
                                Next


                            End If

                            ' Guest surgeons follow with the same counter, selected by LIKE
                            ' '%GUSTSURG%' and labelled through GetTypeDescription.
                            If tb.Select("EmpType='SR' and SurgenType like '%GUSTSURG%' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='SR' and SurgenType like '%GUSTSURG%' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable

                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")


                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")

                                    If Not IsDBNull(tb1.Rows(j)("SurgenName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("SurgenName"), VbStrConv.ProperCase))
                                    End If

                                    If Not IsDBNull(tb1.Rows(j)("SurgenType")) Then
                                        htmlBuilder.AppendLine("(" & StrConv(GetTypeDescription(tb1.Rows(j)("SurgenType")), VbStrConv.ProperCase) & ")")
                                    End If


                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next
                            End If

                            ' NONE rows print only the name. GetTypeDescription has no case for
                            ' NONE and returns an empty string, so adding the role would show
                            ' empty brackets.
                            If tb.Select("EmpType='SR' and SurgenType like '%NONE%' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='SR' and SurgenType like '%NONE%' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable

                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")

                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;' >")
                                    If Not IsDBNull(tb1.Rows(j)("SurgenName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("SurgenName"), VbStrConv.ProperCase))
                                    End If

                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next
                            End If
                            htmlBuilder.AppendLine("</table></td>")

                            htmlBuilder.AppendLine("<td  style='vertical-align:top;white-space:initial;word-break:break-all;'><table  style='width: 100%;box-sizing:border-box;margin-top: 0px;padding:0px' cellspacing='0' cellpadding='0' class='CommonTable'>")

                            htmlBuilder.AppendLine("<tr><td class='subheads'>Anaesthesiologist(s)</td></tr>")
                            ' The anaesthesiologist cell restarts numbering at 1. LIKE '%ANAS%'
                            ' catches FIRSTANAS and SECONDANAS. The NONE group below continues the
                            ' same count and, as for surgeons, leaves out the role.
                            k = 0
                            If tb.Select("EmpType='AN' and SurgenType like '%ANAS%' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='AN' and SurgenType like '%ANAS%' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable

                                k = 0
                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")

                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")

                                    If Not IsDBNull(tb1.Rows(j)("SurgenName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("SurgenName"), VbStrConv.ProperCase))
                                    End If

                                    If Not IsDBNull(tb1.Rows(j)("SurgenType")) Then
                                        htmlBuilder.AppendLine("(" & StrConv(GetTypeDescription(tb1.Rows(j)("SurgenType")), VbStrConv.ProperCase) & ")")
                                    End If

                                    htmlBuilder.AppendLine("</td>")

                                    htmlBuilder.AppendLine("</tr>")

                                Next


                            End If
                            If tb.Select("EmpType='AN' and SurgenType like '%NONE%' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='AN' and SurgenType like '%NONE%' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable

                                For j = 0 To tb1.Rows.Count - 1
                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")
                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("SurgenName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("SurgenName"), VbStrConv.ProperCase))
                                    End If

                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next
                            End If
                            htmlBuilder.AppendLine("</table></td>")

                            htmlBuilder.AppendLine("<td style='vertical-align:top;white-space :initial;word-break:break-all;'><table  style='width: 100%;box-sizing:border-box;margin-top: 0px;padding:0px' cellspacing='0' cellpadding='0' class='CommonTable'>")

                            htmlBuilder.AppendLine("<tr><td class='subheads'>Nurse(s)</td></tr>")
                            ' Nurses and other staff share one cell and one counter: scrub nurses
                            ' (SN) first, then circulating nurses (CN), then other staff (OT).
                            ' Each name is followed by a fixed role label. For nurses the label is
                            ' proper-cased together with the name; for other staff, " (Other
                            ' Staff)" is appended after proper-casing.
                            k = 0
                            If tb.Select("EmpType='SN' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='SN' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable
                                k = 0
                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")


                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("NurseName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("NurseName") & " (Scrub Nurse)", VbStrConv.ProperCase))
                                    End If


                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next


                            End If
                            If tb.Select("EmpType='CN' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='CN' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable


                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")


                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("NurseName")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("NurseName") & " (Circulating Nurse)", VbStrConv.ProperCase))
                                    End If


                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next


                            End If

                            If tb.Select("EmpType='OT' AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("EmpType='OT' AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable


                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")
                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initail;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("OtherStaff")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("OtherStaff"), VbStrConv.ProperCase) & " (Other Staff)")
                                    End If


                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next


                            End If
                            htmlBuilder.AppendLine("</table></td>")


                            htmlBuilder.AppendLine("<td  style='vertical-align:top;white-space:initial;word-break:break-all;'><table  style='width: 100%;box-sizing:border-box;margin-top: 0px;padding:0px' cellspacing='0' cellpadding='0' class='CommonTable'>")
                            htmlBuilder.AppendLine("<tr><td class='subheads'>Equipment(s)</td></tr>")

                            ' Equipment rows are those typed EQ, plus any row of the booking that
                            ' has an EquipmentCode, so a row of another type with an EquipmentCode
                            ' is listed here too. Numbering restarts at 1.
                            If tb.Select("(EmpType='EQ' or (EquipmentCode IS NOT NULL)) AND TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select("(EmpType='EQ' or (EquipmentCode IS NOT NULL))  AND TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable
                                k = 0
                                For j = 0 To tb1.Rows.Count - 1

                                    k = k + 1
                                    htmlBuilder.AppendLine("<tr>")


                                    htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")
                                    If Not IsDBNull(tb1.Rows(j)("EQUIPMENTNAME")) Then
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("EQUIPMENTNAME"), VbStrConv.ProperCase))
                                    End If

                                    htmlBuilder.AppendLine("</td>")
                                    htmlBuilder.AppendLine("</tr>")
                                Next


                            End If
                            htmlBuilder.AppendLine("</table></td>")

                            htmlBuilder.AppendLine("<td  style='vertical-align:top;white-space:initial;word-break:break-all;'><table  style='width: 100%;box-sizing:border-box;margin-top: 0px;padding:0px' cellspacing='0' cellpadding='0' class='CommonTable'>")
                            htmlBuilder.AppendLine("<tr><td class='subheads'>Diagnosis</td></tr>")

                            ' Diagnosis reads every detail row of the booking and keeps those with
                            ' an ICC_DESC, so k counts only diagnoses. Level and type are appended
                            ' when present. ICC_DESC "ACUTE APPENDICITIS" with DIAGLEVEL "PRIMARY"
                            ' and a null DIAGTYPE prints "1. Acute Appendicitis - Primary".
                            If tb.Select(" TB_SLNO ='" & dRow("TbSlno") & "'").Count > 0 Then

                                tb1 = New DataTable
                                tb1 = tb.Select(" TB_SLNO ='" & dRow("TbSlno") & "'").CopyToDataTable
                                k = 0
                                For j = 0 To tb1.Rows.Count - 1

                                    If Not IsDBNull(tb1.Rows(j)("ICC_DESC")) Then
                                        k = k + 1

                                        htmlBuilder.AppendLine("<tr>")


                                        htmlBuilder.AppendLine("<td  style='border:none !important;vertical-align:top;white-space:initial;word-break:break-all;'>")
                                        htmlBuilder.AppendLine(k.ToString & ". " & StrConv(tb1.Rows(j)("ICC_DESC"), VbStrConv.ProperCase) & If(IsDBNull(tb1.Rows(j)("DIAGLEVEL")), "", " - " & StrConv(tb1.Rows(j)("DIAGLEVEL"), VbStrConv.ProperCase)) & If(IsDBNull(tb1.Rows(j)("DIAGTYPE")), "", " - " & StrConv(tb1.Rows(j)("DIAGTYPE"), VbStrConv.ProperCase)))

                                        htmlBuilder.AppendLine("</td>")
                                        htmlBuilder.AppendLine("</tr>")
                                    End If
                                Next


                            End If
                            htmlBuilder.AppendLine("</table></td>")
                            htmlBuilder.AppendLine("</tr>")

                        End If
                    Next
                Next
            End If
            ' When no booking row was written, including when dtStatus is empty, one centred
            ' message row with id emptyrow is added in place of data.
            If slno = 0 Then
                htmlBuilder.AppendLine("<tr>")
                htmlBuilder.AppendLine("<td colspan='9' id='emptyrow' style='text-align:center'>No Booking Status Report !</td>")
                htmlBuilder.AppendLine("</tr>")


            End If

            htmlBuilder.AppendLine("  </tbody></table>")

            Response.Write(htmlBuilder.ToString)

        Catch ex As Exception
            ' On an exception only the message is written, without the table markup built so far.
            Response.Write(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a role code to its display label, upper-casing the input first so lower-case codes
    ''' match too. Unknown codes, including NONE, return an empty string. The booking report calls
    ''' it only when SurgenType is not DBNull.
    ''' </summary>
    Public Function GetTypeDescription(ByVal SurType As String) As String
        GetTypeDescription = ""
        Dim des As String = ""
        Select Case UCase(SurType)
            Case "CHEIFSURG"
                des = "Chief Surgeon"
            Case "ASTSURG01"
                des = "Assistant Surgeon01"
            Case "ASTSURG02"
                des = "Assistant Surgeon02"
            Case "ASTSURG03"
                des = "Assistant Surgeon03"
            Case "ASTSURG03"
                des = "Assistant Surgeon03"
            Case "GUSTSURG"
                des = "Guest Surgeon"
            Case "FIRSTANAS"
                des = "First Anaesthesiologist"
            Case "SECONDANAS"
                des = "Second Anaesthesiologist"
        End Select
        GetTypeDescription = des
    End Function
    ''' <summary>
    ''' Writes the pending-approval count as "&amp;nbsp;(&lt;b&gt;n&lt;/b&gt;)", so 3 pending
    ''' requests show as a bold 3 in brackets after a non-breaking space. There is no Try here, so a
    ''' failure in GetPendingApprovalRequests reaches Page_Load's catch and is logged with no
    ''' output.
    ''' </summary>
    Private Sub TH_GetApprovalCount()

        Dim PendingCount As String
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        PendingCount = objBase.GetPendingApprovalRequests

        Response.Write("&nbsp;(<b>" & PendingCount & "</b>)")
    End Sub

#Region "Theatre Availablity checks"

    ''' <summary>
    ''' Surgeon availability check. Nothing is checked unless the first row of
    ''' GetParamForResourcesAvailability has SURGEONAVAIL = "Y". GetDocAvailability is then asked
    ''' with the booking serial and doctor code. Each returned row becomes a card with patient,
    ''' surgery, start and end time, followed by a question with btnYes and btnNo buttons. An empty
    ''' body therefore means the check is off, no rows came back, or an error was logged.
    ''' </summary>
    Private Sub TH_GetDocAvailability(Optional ByVal DocCode As String = "", Optional ByVal TheatBookingSlNo As String = "")
        Dim objGenFun As New GenFunction

        Try
            Dim dt As New DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim strBuilder As New StringBuilder
            Dim dTableParamForRes As New DataTable
            dTableParamForRes = objTheaterBLL.GetParamForResourcesAvailability

            ' Only the first parameter row is read; its flag columns switch each kind of
            ' availability check on or off independently.
            If Not IsNothing(dTableParamForRes) And dTableParamForRes.Rows.Count > 0 Then
                If dTableParamForRes.Rows(0).Item("SURGEONAVAIL") = "Y" Then
                    dt = objTheaterBLL.GetDocAvailability(TheatBookingSlNo, DocCode)
                    If dt.Rows.Count > 0 Then
                        strBuilder.AppendLine("  <table width='100%' border='0' cellspacing='0' cellpadding='4' class='LGBorder LGShadow' id='tblDoCheckAvailability' style='color:#000;'>")
                        strBuilder.AppendLine("	<tbody>                                                             ")
                        strBuilder.AppendLine("		<tr>                                                            ")
                        ' The heading uses DOC_NAME from the first row only. Each row then gets
                        ' its own AvailabilityDiv card.
                        strBuilder.AppendLine("			<td><Span class='UserName'>" & dt.Rows(0)("DOC_NAME") & "</span> has Booked on ")
                        strBuilder.AppendLine("			</td> ")
                        strBuilder.AppendLine("		</tr>  ")
                        strBuilder.AppendLine("		<tr> ")
                        strBuilder.AppendLine("			<td>")
                        For Each dRow As DataRow In dt.Select
                            strBuilder.AppendLine("<div class='AvailabilityDiv'>")
                            strBuilder.AppendLine("			<table class='CommonTable' cellpadding='0' cellspacing='0' style='width:100%;margin-top: 0px;'>")
                            strBuilder.AppendLine("				<tbody>      ")
                            strBuilder.AppendLine("					<tr><td>Patient</td>  ")
                            ' The patient line shows number, title and the HTML-encoded name, then
                            ' sex and age as years, months and days, for example M/ 34Y 2M 5D.
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("PT_NO") & ",   " & dRow("PTC_TITLE") & "." & Server.HtmlEncode(dRow("PTC_PTNAME").ToString) & ", ")
                            strBuilder.AppendLine(dRow("PTC_SEX") & "/ " & dRow("PTN_YEARAGE") & "Y " & dRow("PTN_MONTHAGE") & "M " & dRow("PTN_DAYAGE") & "D </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr> <td>Surgery</td>                                                ")
                            ' A null SURGERYTYPE leaves only the surgery name; otherwise it is
                            ' appended after " - ".
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("SURGERYNAME") & IIf(IsDBNull(dRow("SURGERYTYPE")), " ", " - " & dRow("SURGERYTYPE")) & " </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>Start Time</td>                             ")
                            ' Start and end use dd/MM/yyyy hh:mm tt, so an end at 17:05 shows
                            ' 05:05 PM in the time part.
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>  ")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>End Time</td>                               ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_ENDDATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("				</tbody>                                                ")
                            strBuilder.AppendLine("			</table>                                                    ")
                            strBuilder.AppendLine("</div>")
                        Next

                        strBuilder.AppendLine("			</td>                                                       ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("		<tr>                                                           ")
                        ' The Yes and No buttons carry fixed ids, btnYes and btnNo. The same ids
                        ' are produced by every availability check here.
                        strBuilder.AppendLine("		<td> <div class='AskDiv'>Do you want to add this doctor ? <input type='button' id=btnYes Class='NewButton' Value='Yes' style='width:60px'/>")
                        strBuilder.AppendLine("            <input type='button' Class='NewButton' id='btnNo'  Value='No' style='width:60px; margin-left:5px;'/> </div>")
                        strBuilder.AppendLine("		</td>                                                          ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("        </tbody></table>")
                        strBuilder.AppendLine("</div>")
                        Response.Write(strBuilder.ToString)
                    Else
                        ' No rows leaves the builder empty, so this writes an empty string.
                        Response.Write(strBuilder.ToString)

                    End If
                End If
            End If
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Same flow and markup as TH_GetDocAvailability, but gated on ANAESAVAIL instead of
    ''' SURGEONAVAIL. It also queries GetDocAvailability, passing the anaesthesiologist's code as
    ''' the doctor code; only the prompt text differs. The outer table keeps the id
    ''' tblDoCheckAvailability.
    ''' </summary>
    Private Sub TH_GetAnaesAvailability(Optional ByVal AnaesCode As String = "", Optional ByVal TheatBookingSlNo As String = "")
        Dim objGenFun As New GenFunction

        Try
            Dim dt As New DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim strBuilder As New StringBuilder
            Dim dTableParamForRes As New DataTable
            dTableParamForRes = objTheaterBLL.GetParamForResourcesAvailability

            If Not IsNothing(dTableParamForRes) And dTableParamForRes.Rows.Count > 0 Then
                If dTableParamForRes.Rows(0).Item("ANAESAVAIL") = "Y" Then
                    dt = objTheaterBLL.GetDocAvailability(TheatBookingSlNo, AnaesCode)
                    If dt.Rows.Count > 0 Then
                        strBuilder.AppendLine("  <table width='100%' border='0' cellspacing='0' cellpadding='4' class='LGBorder LGShadow' id='tblDoCheckAvailability' style='color:#000;'>")
                        strBuilder.AppendLine("	<tbody>                                                             ")
                        strBuilder.AppendLine("		<tr>                                                            ")
                        strBuilder.AppendLine("			<td><Span class='UserName'>" & dt.Rows(0)("DOC_NAME") & "</span> has Booked on ")
                        strBuilder.AppendLine("			</td> ")
                        strBuilder.AppendLine("		</tr>  ")
                        strBuilder.AppendLine("		<tr> ")
                        strBuilder.AppendLine("			<td>")
                        For Each dRow As DataRow In dt.Select
                            strBuilder.AppendLine("<div class='AvailabilityDiv'>")
                            strBuilder.AppendLine("			<table class='CommonTable' cellpadding='0' cellspacing='0' style='width:100%;margin-top: 0px;'>")
                            strBuilder.AppendLine("				<tbody>      ")
                            strBuilder.AppendLine("					<tr><td>Patient</td>  ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("PT_NO") & ",   " & dRow("PTC_TITLE") & "." & Server.HtmlEncode(dRow("PTC_PTNAME").ToString) & ", ")
                            strBuilder.AppendLine(dRow("PTC_SEX") & "/ " & dRow("PTN_YEARAGE") & "Y " & dRow("PTN_MONTHAGE") & "M " & dRow("PTN_DAYAGE") & "D </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr> <td>Surgery</td>                                                ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("SURGERYNAME") & IIf(IsDBNull(dRow("SURGERYTYPE")), " ", " - " & dRow("SURGERYTYPE")) & " </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>Start Time</td>                             ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>  ")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>End Time</td>                               ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_ENDDATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("				</tbody>                                                ")
                            strBuilder.AppendLine("			</table>                                                    ")
                            strBuilder.AppendLine("</div>")
                        Next

                        strBuilder.AppendLine("			</td>                                                       ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("		<tr>                                                           ")
                        strBuilder.AppendLine("		<td> <div class='AskDiv'>Do you want to add this anaesthesiologist ? <input type='button' id=btnYes Class='NewButton' Value='Yes' style='width:60px'/>")
                        strBuilder.AppendLine("            <input type='button' Class='NewButton' id='btnNo'  Value='No' style='width:60px; margin-left:5px;'/> </div>")
                        strBuilder.AppendLine("		</td>                                                          ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("        </tbody></table>")
                        strBuilder.AppendLine("</div>")

                        Response.Write(strBuilder.ToString)
                    Else
                        Response.Write(strBuilder.ToString)

                    End If
                End If
            End If
        Catch ex As Exception

            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Scrub nurse check gated on SCRUBNURSEAVAIL. GetNursesAvailability receives the booking
    ''' serial and the nurse serial, and the heading shows NR_NAME from the first row.
    ''' </summary>
    Private Sub TH_GetScrubNursesAvailability(Optional ByVal NurseSlNo As String = "", Optional ByVal TheatBookingSlNo As String = "")
        Dim objGenFun As New GenFunction

        Try
            Dim dt As New DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim strBuilder As New StringBuilder
            Dim dTableParamForRes As New DataTable
            dTableParamForRes = objTheaterBLL.GetParamForResourcesAvailability

            If Not IsNothing(dTableParamForRes) And dTableParamForRes.Rows.Count > 0 Then
                If dTableParamForRes.Rows(0).Item("SCRUBNURSEAVAIL") = "Y" Then
                    dt = objTheaterBLL.GetNursesAvailability(TheatBookingSlNo, NurseSlNo)
                    If dt.Rows.Count > 0 Then
                        strBuilder.AppendLine("  <table width='100%' border='0' cellspacing='0' cellpadding='4' class='LGBorder LGShadow' id='tblDoCheckAvailability' style='color:#000;'>")
                        strBuilder.AppendLine("	<tbody>                                                             ")
                        strBuilder.AppendLine("		<tr>                                                            ")
                        strBuilder.AppendLine("			<td><Span class='UserName'>" & dt.Rows(0)("NR_NAME") & "</span> has Booked on ")
                        strBuilder.AppendLine("			</td> ")
                        strBuilder.AppendLine("		</tr>  ")
                        strBuilder.AppendLine("		<tr> ")
                        strBuilder.AppendLine("			<td>")
                        For Each dRow As DataRow In dt.Select
                            strBuilder.AppendLine("<div class='AvailabilityDiv'>")
                            strBuilder.AppendLine("			<table class='CommonTable' cellpadding='0' cellspacing='0' style='width:100%;margin-top: 0px;'>")
                            strBuilder.AppendLine("				<tbody>      ")
                            strBuilder.AppendLine("					<tr><td>Patient</td>  ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("PT_NO") & ",   " & dRow("PTC_TITLE") & "." & Server.HtmlEncode(dRow("PTC_PTNAME").ToString) & ", ")
                            strBuilder.AppendLine(dRow("PTC_SEX") & "/ " & dRow("PTN_YEARAGE") & "Y " & dRow("PTN_MONTHAGE") & "M " & dRow("PTN_DAYAGE") & "D </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr> <td>Surgery</td>                                                ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("SURGERYNAME") & IIf(IsDBNull(dRow("SURGERYTYPE")), " ", " - " & dRow("SURGERYTYPE")) & " </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>Start Time</td>                             ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>  ")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>End Time</td>                               ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_ENDDATE"), "dd/MM/yyyy hh:mm tt") & " ")
                            ' The end-time cell carries a badge from TBC_TYPE: SN shows Scrub
                            ' Nurse, CN shows Circulatory Nurse, and any other value closes the
                            ' cell with no badge.
                            If dRow("TBC_TYPE") = "SN" Then
                                strBuilder.AppendLine(" <span class='LGShadow LGBorder' style='float: right; background-color:#4F4FCE; color: rgb(242, 245, 247);padding: 1px;'>Scrub Nurse</span>	 </td>")
                            ElseIf dRow("TBC_TYPE") = "CN" Then
                                strBuilder.AppendLine(" <span class='LGShadow LGBorder' style='float: right; background-color:#4F4FCE; color: rgb(242, 245, 247);padding: 1px;'>Circulatory Nurse</span>	 </td>")
                            Else

                                strBuilder.AppendLine(" </td>")
                            End If

                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("				</tbody>                                                ")
                            strBuilder.AppendLine("			</table>                                                    ")
                            strBuilder.AppendLine("</div>")
                        Next

                        strBuilder.AppendLine("			</td>                                                       ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("		<tr>                                                           ")
                        strBuilder.AppendLine("		<td> <div class='AskDiv'>Do you want to add this scrub nurse ? <input type='button' id=btnYes Class='NewButton' Value='Yes' style='width:60px'/>")
                        strBuilder.AppendLine("            <input type='button' Class='NewButton' id='btnNo'  Value='No' style='width:60px; margin-left:5px;'/> </div>")
                        strBuilder.AppendLine("		</td>                                                          ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("        </tbody></table>")
                        strBuilder.AppendLine("</div>")
                        Response.Write(strBuilder.ToString)
                    Else
                        Response.Write(strBuilder.ToString)

                    End If
                End If
            End If
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Identical to the scrub nurse check except for the CIRNURSEAVAIL flag and the prompt wording.
    ''' Both call GetNursesAvailability with the same arguments, and in either check the badge tells
    ''' SN and CN bookings apart.
    ''' </summary>
    Private Sub TH_GetCirculatoryNursesAvailability(Optional ByVal NurseSlNo As String = "", Optional ByVal TheatBookingSlNo As String = "")
        Dim objGenFun As New GenFunction

        Try
            Dim dt As New DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim strBuilder As New StringBuilder
            Dim dTableParamForRes As New DataTable
            dTableParamForRes = objTheaterBLL.GetParamForResourcesAvailability

            If Not IsNothing(dTableParamForRes) And dTableParamForRes.Rows.Count > 0 Then
                If dTableParamForRes.Rows(0).Item("CIRNURSEAVAIL") = "Y" Then
                    dt = objTheaterBLL.GetNursesAvailability(TheatBookingSlNo, NurseSlNo)
                    If dt.Rows.Count > 0 Then
                        strBuilder.AppendLine("  <table width='100%' border='0' cellspacing='0' cellpadding='4' class='LGBorder LGShadow' id='tblDoCheckAvailability' style='color:#000;'>")
                        strBuilder.AppendLine("	<tbody>                                                             ")
                        strBuilder.AppendLine("		<tr>                                                            ")
                        strBuilder.AppendLine("			<td><Span class='UserName'>" & dt.Rows(0)("NR_NAME") & "</span> has Booked on ")
                        strBuilder.AppendLine("			</td> ")
                        strBuilder.AppendLine("		</tr>  ")
                        strBuilder.AppendLine("		<tr> ")
                        strBuilder.AppendLine("			<td>")
                        For Each dRow As DataRow In dt.Select
                            strBuilder.AppendLine("<div class='AvailabilityDiv'>")
                            strBuilder.AppendLine("			<table class='CommonTable' cellpadding='0' cellspacing='0' style='width:100%;margin-top: 0px;'>")
                            strBuilder.AppendLine("				<tbody>      ")
                            strBuilder.AppendLine("					<tr><td>Patient</td>  ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("PT_NO") & ",   " & dRow("PTC_TITLE") & "." & Server.HtmlEncode(dRow("PTC_PTNAME").ToString) & ", ")
                            strBuilder.AppendLine(dRow("PTC_SEX") & "/ " & dRow("PTN_YEARAGE") & "Y " & dRow("PTN_MONTHAGE") & "M " & dRow("PTN_DAYAGE") & "D </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr> <td>Surgery</td>                                                ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("SURGERYNAME") & IIf(IsDBNull(dRow("SURGERYTYPE")), " ", " - " & dRow("SURGERYTYPE")) & " </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>Start Time</td>                             ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>  ")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>End Time</td>                               ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_ENDDATE"), "dd/MM/yyyy hh:mm tt") & " ")
                            If dRow("TBC_TYPE") = "SN" Then
                                strBuilder.AppendLine(" <span class='LGShadow LGBorder' style='float: right; background-color:#4F4FCE; color: rgb(242, 245, 247);padding: 1px;'>Scrub Nurse</span>	 </td>")
                            ElseIf dRow("TBC_TYPE") = "CN" Then
                                strBuilder.AppendLine(" <span class='LGShadow LGBorder' style='float: right; background-color:#4F4FCE; color: rgb(242, 245, 247);padding: 1px;'>Circulatory Nurse</span>	 </td>")
                            Else

                                strBuilder.AppendLine(" </td>")
                            End If

                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("				</tbody>                                                ")
                            strBuilder.AppendLine("			</table>                                                    ")
                            strBuilder.AppendLine("</div>")
                        Next

                        strBuilder.AppendLine("			</td>                                                       ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("		<tr>                                                           ")
                        strBuilder.AppendLine("		<td> <div class='AskDiv'>Do you want to add this Circulatory Nurse ? <input type='button' id=btnYes Class='NewButton' Value='Yes' style='width:60px'/>")
                        strBuilder.AppendLine("            <input type='button' Class='NewButton' id='btnNo'  Value='No' style='width:60px; margin-left:5px;'/> </div>")
                        strBuilder.AppendLine("		</td>                                                          ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("        </tbody></table>")
                        strBuilder.AppendLine("</div>")
                        Response.Write(strBuilder.ToString)
                    Else
                        Response.Write(strBuilder.ToString)

                    End If
                End If
            End If
        Catch ex As Exception

            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Equipment check gated on EQUIPAVAIL. It queries GetEquipmentAvailability with the booking
    ''' serial and equipment code; the heading shows EQ_NAME, and the cards have no role badge.
    ''' </summary>
    Private Sub TH_GetEquipmentAvailability(Optional ByVal EquipmentCode As String = "", Optional ByVal TheatBookingSlNo As String = "")
        Dim objGenFun As New GenFunction

        Try
            Dim dt As New DataTable
            Dim objTheaterBLL As New TheaterBLL
            Dim strBuilder As New StringBuilder
            Dim dTableParamForRes As New DataTable
            dTableParamForRes = objTheaterBLL.GetParamForResourcesAvailability

            If Not IsNothing(dTableParamForRes) And dTableParamForRes.Rows.Count > 0 Then
                If dTableParamForRes.Rows(0).Item("EQUIPAVAIL") = "Y" Then
                    dt = objTheaterBLL.GetEquipmentAvailability(TheatBookingSlNo, EquipmentCode)
                    If dt.Rows.Count > 0 Then
                        strBuilder.AppendLine("  <table width='100%' border='0' cellspacing='0' cellpadding='4' class='LGBorder LGShadow' id='tblDoCheckAvailability' style='color:#000;'>")
                        strBuilder.AppendLine("	<tbody>                                                             ")
                        strBuilder.AppendLine("		<tr>                                                            ")
                        strBuilder.AppendLine("			<td><Span class='UserName'>" & dt.Rows(0)("EQ_NAME") & "</span> has Booked on ")
                        strBuilder.AppendLine("			</td> ")
                        strBuilder.AppendLine("		</tr>  ")
                        strBuilder.AppendLine("		<tr> ")
                        strBuilder.AppendLine("			<td>")
                        For Each dRow As DataRow In dt.Select
                            strBuilder.AppendLine("<div class='AvailabilityDiv'>")
                            strBuilder.AppendLine("			<table class='CommonTable' cellpadding='0' cellspacing='0' style='width:100%;margin-top: 0px;'>")
                            strBuilder.AppendLine("				<tbody>      ")
                            strBuilder.AppendLine("					<tr><td>Patient</td>  ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("PT_NO") & ",   " & dRow("PTC_TITLE") & "." & Server.HtmlEncode(dRow("PTC_PTNAME").ToString) & ", ")
                            strBuilder.AppendLine(dRow("PTC_SEX") & "/ " & dRow("PTN_YEARAGE") & "Y " & dRow("PTN_MONTHAGE") & "M " & dRow("PTN_DAYAGE") & "D </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr> <td>Surgery</td>                                                ")
                            strBuilder.AppendLine("						<td class='LValue'>" & dRow("SURGERYNAME") & IIf(IsDBNull(dRow("SURGERYTYPE")), " ", " - " & dRow("SURGERYTYPE")) & " </td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>Start Time</td>                             ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_DATE"), "dd/MM/yyyy hh:mm tt") & "</td>  ")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("					<tr>                                                ")
                            strBuilder.AppendLine("						<td>End Time</td>                               ")
                            strBuilder.AppendLine("						<td class='LValue'>" & objGenFun.GetDateString(dRow("TBD_ENDDATE"), "dd/MM/yyyy hh:mm tt") & "</td>")
                            strBuilder.AppendLine("					</tr>                                               ")
                            strBuilder.AppendLine("				</tbody>                                                ")
                            strBuilder.AppendLine("			</table>                                                    ")
                            strBuilder.AppendLine("</div>")
                        Next

                        strBuilder.AppendLine("			</td>                                                       ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("		<tr>                                                           ")
                        strBuilder.AppendLine("		<td> <div class='AskDiv'>Do you want to add this Equipment? <input type='button' id=btnYes Class='NewButton' Value='Yes' style='width:60px'/>")
                        strBuilder.AppendLine("            <input type='button' Class='NewButton' id='btnNo'  Value='No' style='width:60px; margin-left:5px;'/> </div>")
                        strBuilder.AppendLine("		</td>                                                          ")
                        strBuilder.AppendLine("		</tr>                                                           ")
                        strBuilder.AppendLine("        </tbody></table>")
                        strBuilder.AppendLine("</div>")
                        Response.Write(strBuilder.ToString)
                    Else
                        Response.Write(strBuilder.ToString)

                    End If
                End If
            End If
        Catch ex As Exception

            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Procedure category picker. Each entry passes PC_CODE, the encoded PCC_DESC and the sndr
    ''' request value, trimmed and encoded, to InsertProCategories. Searchval reaches Regex.Escape
    ''' without a Nothing check, so a request without searchval writes the exception message.
    ''' </summary>
    Private Sub TH_ProCastegories(Optional ByVal Searchval As String = "", Optional ByVal sndr As String = "")
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try

            objDatatable = ObjTheater.GetProCategories(Searchval)

            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertProCategories('" & row("PC_CODE") & "','" & ScriptArg(row("PCC_DESC").ToString) & "','" & ScriptArg(Trim(sndr)) & "');"">" & (Regex.Replace(row("PCC_DESC").ToString, Regex.Escape(Searchval), "<span style='color:red'>" + HighlightText(Searchval) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Discount authority picker. GetDiscountAuthority filters by Word, and ctrl is trimmed and
    ''' returned as InsertDisAuthority's third argument. ctrl is trimmed before encoding, so a
    ''' request without ctrl throws inside the Try and the exception message is written.
    ''' </summary>
    Private Sub TH_GetDiscountAthority(ByVal ctrl As String, ByVal Word As String)
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try
            objDatatable = ObjTheater.GetDiscountAuthority(Word)
            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertDisAuthority('" & row("DA_CODE") & "','" & ScriptArg(row("DAC_DESC").ToString) & "','" & ScriptArg(ctrl.Trim) & "');"">" & (Regex.Replace(row("DAC_DESC").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' User picker. GetUsers filters by Word, and each entry passes US_CODE and the encoded
    ''' USC_NAME to InsertUsers.
    ''' </summary>
    Private Sub TH_GetUsers(ByVal Word As String)
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try
            objDatatable = ObjTheater.GetUsers(Word)
            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertUsers('" & row("US_CODE") & "','" & ScriptArg(row("USC_NAME").ToString) & "');"">" & (Regex.Replace(row("USC_NAME").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Remark picker fed by GetCancelReason with the fixed type "T" and the search word. Only
    ''' RSC_DESC is passed to InsertRemarks, so the client receives text, not a code.
    ''' </summary>
    Private Sub TH_Remarks(ByVal Word As String)
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim objDatatable As New DataTable
        Dim objStringBuilder As New StringBuilder

        Try
            objDatatable = ObjTheater.GetCancelReason("T", Word)
            If objDatatable.Rows.Count > 0 Then
                objStringBuilder.AppendLine("<Ul>")
                For Each row As DataRow In objDatatable.Rows
                    objStringBuilder.AppendLine("<li><a href='javascript:void(0)' onclick=""javascript:InsertRemarks('" & ScriptArg(row("RSC_DESC").ToString) & "');"">" & (Regex.Replace(row("RSC_DESC").ToString, Regex.Escape(Word), "<span style='color:red'>" + HighlightText(Word) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                objStringBuilder.AppendLine("</Ul>")
            Else
                objStringBuilder.AppendLine("<Ul>")
                objStringBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                objStringBuilder.AppendLine("</Ul>")
            End If
            Response.Write(objStringBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Department-based doctor picker. A selection made of exactly two single quotes is passed on
    ''' unchanged; any other value has its commas expanded as in TH_GetDoctorsListByType. Entries
    ''' always call InsertAnaesDoctor, whatever DocType is.
    ''' </summary>
    Private Sub TH_GetDoctorsListByDepartment(ByVal DocType As String, Optional ByVal SelDocCode As String = "", Optional ByVal SearchVal As String = "", Optional ByVal Txid As String = "")
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Dim objBase As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Try

            If SelDocCode <> "''" Then
                SelDocCode = SelDocCode.Replace(",", "','")
            End If
            tb = objBase.GetDoctorByDepartment(DocType, Session("HoCode"), SelDocCode, SearchVal)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul>")
                For Each dRow As DataRow In tb.Rows
                    ' Visual Basic compares a Nothing string as equal to "", so a request without
                    ' Txid takes the three-argument branch instead of throwing. A non-empty Txid
                    ' is encoded and added as the fourth argument.
                    If Txid <> "" Then
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertAnaesDoctor('" & dRow("DOC_NAME").Replace("'", "\'") & "','" & dRow("DO_CODE") & "','" & dRow("SPECIALITY").Replace("'", "\'") & "','" & ScriptArg(Txid) & "');"">" & (Regex.Replace(dRow("DOC_NAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                    Else
                        strBuilder.AppendLine("<li><a href=""javascript:void(0)"" onclick=""javascript:InsertAnaesDoctor('" & dRow("DOC_NAME").Replace("'", "\'") & "','" & dRow("DO_CODE") & "','" & dRow("SPECIALITY").Replace("'", "\'") & "');"">" & (Regex.Replace(dRow("DOC_NAME").ToString, Regex.Escape(SearchVal), "<span style='color:red'>" + HighlightText(SearchVal) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                    End If

                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Tax picker backed by HospitalBLL.GetTaxes. InsertOtherTaxes receives the proper-cased
    ''' description, TX_CODE, the search word, TXN_PURPER, TXN_MRPPER, TXC_FREEQTYTAX, TXN_SALPER
    ''' and the control id. Errors are logged through the page-level objGenFun and nothing is
    ''' written.
    ''' </summary>
    Private Sub TH_GetTaxes(ByVal sWord As String, Optional ByVal controlId As String = "")
        Dim objBase As New HospitalBLL
        Dim tb As New DataTable
        Dim strBuilder As New StringBuilder
        Try
            tb = objBase.GetTaxes(sWord)
            If tb.Rows.Count > 0 Then
                strBuilder.AppendLine("<Ul style='white-space: nowrap;'>")
                For Each dRow As DataRow In tb.Rows
                    ' The li title holds the full proper-cased description. The link text is
                    ' shortened when the raw description is longer than 15 characters: the first
                    ' 12 characters of the trimmed, proper-cased text plus "...". "value added tax
                    ' standard" therefore shows as "Value Added ...". Highlighting runs on the
                    ' shortened text, so a match beyond the twelfth character is not marked.
                    strBuilder.AppendLine("<li title='" & StrConv(dRow("TXC_DESC"), VbStrConv.ProperCase) & "'><a href='javascript:void(0)' onclick=""javascript:InsertOtherTaxes('" & ScriptArg(StrConv(dRow("TXC_DESC"), VbStrConv.ProperCase)) & "','" & dRow("TX_CODE") & "','" & ScriptArg(sWord) & "','" & dRow("TXN_PURPER") & "','" & dRow("TXN_MRPPER") & "','" & dRow("TXC_FREEQTYTAX") & "','" & dRow("TXN_SALPER") & "','" & ScriptArg(controlId) & "');"">" & (Regex.Replace(IIf(Len(dRow("TXC_DESC")) > 15, Left(StrConv(Trim(dRow("TXC_DESC")), VbStrConv.ProperCase), 12) + "...", StrConv(Trim(dRow("TXC_DESC")), VbStrConv.ProperCase)), Regex.Escape(sWord), "<span style='color:red'>" + HighlightText(sWord) + "</span>", RegexOptions.IgnoreCase)) & "</a></li>")
                Next
                strBuilder.AppendLine("</Ul>")
            Else
                strBuilder.AppendLine("<Ul>")
                strBuilder.AppendLine("<li><a><span style='color:red'>No Data Found</span></a><li>")
                strBuilder.AppendLine("</Ul>")
            End If
            Response.Write(strBuilder.ToString)
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the Major Complications pop-up. It has a header with a close image and a table of
    ''' template descriptions from getMajorComplicationTemplate. Each row has a serial, the
    ''' description text, a hidden input repeating it and a checkbox. A footer holds the buttons.
    ''' </summary>
    Private Sub TH_MajorComplications()
        Dim objGenFunc As New GenFunction
        Dim dt As New DataTable
        Dim ObjTheater As New Cylaza.Mediware.CAS.Domain.TheaterBLL
        Dim strbr As New StringBuilder
        Try

            dt = ObjTheater.getMajorComplicationTemplate
            Dim slno As Integer
            ' The serial starts at 1 and rises by one per template row, independent of any value
            ' in the data.
            slno = 1
            strbr.Append("<div class='ClsTemplateHead' id='DivTemplateHead' align='center'>Major Complications<img src='../img/boxclose.png' alt='' class='MajorTemplateClose' /></div>")
            strbr.Append("<div id='DivTemplate' align='center'>")
            strbr.Append("<table style='width:100%;margin-bottom:10px;' id='tblMajorTemplates' border='0' cellspacing='0' cellpadding='2' class='TableData FS11 TableDataHover'>")
            strbr.Append("<thead>")
            strbr.Append("<tr class='TableHead' style='height:28px' >")
            strbr.Append("<th style='width: 2%; height: 18px;' nowrap='nowrap'  align='center'>SI#</th>")
            strbr.Append("<th style='width: 93%; height: 18px;' align='left'>Description</th>")
            strbr.Append("<th style='width: 5%; height: 18px;' align='center'>Select</th>")
            strbr.Append("</tr>")
            strbr.Append("</thead>")
            strbr.Append("<tbody>")
            For Each row In dt.Rows
                strbr.Append("<tr class='TableData'>")
                strbr.Append("<td style='text-align: center;'>")
                strbr.Append(slno & " </td>")
                strbr.Append("<td style='word-wrap:break-word;' align='left'> " & row("MAJ_DESC") & " " + "<input type='hidden' id='hidTempDesc' name='hidTempDesc' value='" & row("MAJ_DESC") & "'></td>")
                strbr.Append("<td nowrap style='text-align: center;' > <input type='checkbox' id='chkSelect' /></td>")
                strbr.Append("</tr>")
                slno = slno + 1
            Next
            strbr.Append("</tbody>")
            strbr.Append("</table>")
            strbr.Append("<div style='position: absolute;bottom:0px;margin-top: 10px; margin-right: 5px;width:100%;background-color: #f1f1f1;text-align: right;padding: 10px 0px 4px 0px;'>")
            ' The Add button is written only when at least one template row exists. The Close
            ' button is always present, so an empty template list still gives a closable pop-up.
            If dt.Rows.Count > 0 Then
                strbr.Append(" <input type='button' id='btnMajorAddTemplate' value='Add' title='Add Data' class='NewButton' style='margin-right: 5px;width: 50px;' >")

            End If
            strbr.Append("<input type='button' id='btnMajorClose' value='Close' title='Close' class='NewButton' runat='server' style='margin-right:5px;width: 50px;'>")

            strbr.Append("</div>")
            strbr.Append("</div >")

            Response.Write(strbr.ToString)
        Catch ex As Exception
            objGenFunc.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

#End Region
End Class
