Namespace Cylaza.Mediware.CAS.Domain
    Public Class TheaterBLL

        ''' <summary>
        ''' As in every search here, matching is a case-insensitive substring test. An empty
        ''' SearchVal lists all stores, because STRPOS returns 1 for it. A Nothing SearchVal becomes
        ''' DBNull, which makes STRPOS NULL and lists none.
        ''' </summary>
        Public Function GetStores(ByVal SearchVal As String) As DataTable
            Return GetDataTable("SELECT st_code, psc_desc FROM stores WHERE STRPOS(LOWER(psc_desc), LOWER(@p0)) > 0 ORDER BY psc_desc", SearchVal)
        End Function

        Public Function GetProCategories(ByVal SearchVal As String) As DataTable
            Return GetDataTable("SELECT pc_code, pcc_desc FROM procedure_categories WHERE STRPOS(LOWER(pcc_desc), LOWER(@p0)) > 0 ORDER BY pcc_desc", SearchVal)
        End Function

        Public Function GetTheatreDetails(ByVal SearchVal As String) As DataTable
            ' Each row also carries the theatre's outlet and hospital codes. Neither code is
            ' filtered, so theatres of every outlet and hospital can match.
            Return GetDataTable("SELECT th_code, thc_desc, ou_code, mh_code FROM theatres WHERE STRPOS(LOWER(thc_desc), LOWER(@p0)) > 0 ORDER BY thc_desc", SearchVal)
        End Function

        ' The operating tables, of theatre ThCode when it is given.
        Public Function GetTheatreTableDetails(ByVal SearchVal As String, ByVal ThCode As String) As DataTable
            ' The inner join drops tables whose theatre row is missing. The test @p1 = '' lets an
            ' empty ThCode list the tables of every theatre, while a Nothing ThCode becomes NULL
            ' and lists none.
            Return GetDataTable("SELECT t.ot_code, t.otc_desc, t.th_code, h.thc_desc FROM theatre_tables t JOIN theatres h ON h.th_code = t.th_code " &
                                "WHERE STRPOS(LOWER(t.otc_desc), LOWER(@p0)) > 0 AND (@p1 = '' OR t.th_code = @p1) ORDER BY t.otc_desc", SearchVal, ThCode)
        End Function

        Public Function GetDoctorsListByType(ByVal DocType As String, ByVal HoCode As String, ByVal SelDocCode As String, ByVal SearchVal As String) As DataTable
            ' SplitCodes turns the already chosen codes into a text array, and do_code <> ALL(@p2)
            ' leaves those doctors out. For "D5,D9" the array is {D5,D9}. For "" or "''" the array
            ' is empty, <> ALL is then true, and nobody is excluded.
            Return GetDataTable("SELECT doc_name, do_code, speciality FROM doctors WHERE doc_type = @p0 AND mh_code = @p1 AND do_code <> ALL(@p2) " &
                                "AND STRPOS(LOWER(doc_name), LOWER(@p3)) > 0 ORDER BY doc_name", DocType, HoCode, SplitCodes(SelDocCode), SearchVal)
        End Function

        Public Function GetDoctorByDepartment(ByVal DeptCode As String, ByVal HoCode As String, ByVal SelDocCode As String, ByVal SearchVal As String) As DataTable
            ' The query matches GetDoctorsListByType except that it filters on department code
            ' instead of doctor type. The arguments bind as @p0 to @p3 in call order.
            Return GetDataTable("SELECT doc_name, do_code, speciality FROM doctors WHERE dp_code = @p0 AND mh_code = @p1 AND do_code <> ALL(@p2) " &
                                "AND STRPOS(LOWER(doc_name), LOWER(@p3)) > 0 ORDER BY doc_name", DeptCode, HoCode, SplitCodes(SelDocCode), SearchVal)
        End Function

        Public Function GetNursesForTheatre(ByVal SearchVal As String, ByVal SelNurseID As String) As DataTable
            ' Here the search value is @p0 and the exclusion array is @p1. nr_slno is cast to text
            ' so the serials compare with the string codes; for example, SelNurseID "2" leaves out
            ' the nurse with serial 2.
            Return GetDataTable("SELECT nr_name, nr_slno FROM nurses WHERE nr_slno::text <> ALL(@p1) AND STRPOS(LOWER(nr_name), LOWER(@p0)) > 0 ORDER BY nr_name", SearchVal, SplitCodes(SelNurseID))
        End Function

        Public Function GetOtherStaffs(ByVal SearchVal As String, ByVal SelStaffID As String) As DataTable
            ' The name is aliased as username for the caller. Staff whose codes are in SelStaffID
            ' are left out through the same text-array test.
            Return GetDataTable("SELECT usc_name AS username, us_code FROM users WHERE us_code <> ALL(@p1) AND STRPOS(LOWER(usc_name), LOWER(@p0)) > 0 ORDER BY usc_name", SearchVal, SplitCodes(SelStaffID))
        End Function

        Public Function GetUsers(ByVal SearchVal As String) As DataTable
            Return GetDataTable("SELECT us_code, usc_name FROM users WHERE STRPOS(LOWER(usc_name), LOWER(@p0)) > 0 ORDER BY usc_name", SearchVal)
        End Function

        Public Function GetEquipmentsByType(ByVal EquipType As String, ByVal HoCode As String, ByVal SelEquipmentCode As String, ByVal SearchVal As String) As DataTable
            ' Rows are filtered on type and hospital, and the codes in SelEquipmentCode are then
            ' excluded with <> ALL.
            Return GetDataTable("SELECT eq_name, eq_code, eq_type FROM equipment WHERE eq_type = @p0 AND mh_code = @p1 AND eq_code <> ALL(@p2) " &
                                "AND STRPOS(LOWER(eq_name), LOWER(@p3)) > 0 ORDER BY eq_name", EquipType, HoCode, SplitCodes(SelEquipmentCode), SearchVal)
        End Function

        Public Function GetDiagnosisForRequest(ByVal Word As String) As DataTable
            ' A word matches either the ICD code or its description, so "k4" finds K40 and K41.
            ' The version column is returned with each row.
            Return GetDataTable("SELECT ic_code, icc_desc, icc_version FROM icd_codes WHERE STRPOS(LOWER(ic_code), LOWER(@p0)) > 0 " &
                                "OR STRPOS(LOWER(icc_desc), LOWER(@p0)) > 0 ORDER BY icc_desc", Word)
        End Function

        Public Function GetDiscountAuthority(ByVal SearchVal As String) As DataTable
            Return GetDataTable("SELECT da_code, dac_desc FROM discount_authorities WHERE STRPOS(LOWER(dac_desc), LOWER(@p0)) > 0 ORDER BY dac_desc", SearchVal)
        End Function

        Public Function GetCancelReason(ByVal ReasonType As String, ByVal SearchVal As String) As DataTable
            ' ReasonType picks one kind of cancel reason by exact match before the description
            ' search narrows the list.
            Return GetDataTable("SELECT rs_code, rsc_desc FROM cancel_reasons WHERE rsc_type = @p0 AND STRPOS(LOWER(rsc_desc), LOWER(@p1)) > 0 ORDER BY rsc_desc", ReasonType, SearchVal)
        End Function

        Public Function getMajorComplicationTemplate() As DataTable
            ' No values are passed, so GetDataTable receives an empty ParamArray and binds
            ' nothing. Lines come back in maj_slno order.
            Return GetDataTable("SELECT maj_desc FROM major_complications ORDER BY maj_slno")
        End Function

        ' Procedures with the room category's rate and tax; with the scheme's cover where the patient is insured and the scheme covers it.
        Public Function GetOtherProcedures(ByVal Word As String, ByVal PdCode As String, ByVal RcCode As String, ByVal SchemeCode As String, ByVal Insured As String, ByVal InsNo As String) As DataTable
            ' The rate join is keyed on room category @p1, so a procedure with no rate there keeps
            ' rate NULL. Putting @p3 = 'Y' in the scheme join's ON clause keeps every procedure.
            ' When the patient is not insured, no scheme row joins: insstatus is 'N', discount and
            ' copay are 0, and rate1 falls back to the room rate. When insured and covered, rate1
            ' takes the scheme's rate, e.g. 900 against 1500.
            Return GetDataTable("SELECT p.pd_code, p.pdc_desc, p.pdc_hour, p.pdc_minhour, p.cpt_code, p.equipment, p.rateedit, p.srn_taxsplitper, r.rate, " &
                                "t.txc_desc AS taxdesc, t.txn_salper AS taxper, t.tx_code AS taxcode, CASE WHEN s.pd_code IS NULL THEN 'N' ELSE 'Y' END AS insstatus, " &
                                "COALESCE(s.approvalreq, 'N') AS approvalreq, COALESCE(s.discper, 0) AS discper, COALESCE(s.copayper, 0) AS copayper, COALESCE(s.rate, r.rate) AS rate1 " &
                                "FROM procedures p LEFT JOIN procedure_rates r ON r.pd_code = p.pd_code AND r.rc_code = @p1 LEFT JOIN taxes t ON t.tx_code = p.tx_code " &
                                "LEFT JOIN scheme_procedures s ON s.pd_code = p.pd_code AND s.sc_code = @p2 AND @p3 = 'Y' " &
                                "WHERE STRPOS(LOWER(p.pdc_desc), LOWER(@p0)) > 0 OR STRPOS(LOWER(p.cpt_code), LOWER(@p0)) > 0 ORDER BY p.pdc_desc", Word, RcCode, SchemeCode, Insured)
        End Function

        ' The bookings that start from FromDate to ToDate, both days whole, of one theatre or of all when Theatre is empty.
        Public Function GetOTBookingStatusMainDetails(ByVal Theatre As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime) As DataTable
            ' Hours is the epoch difference in seconds divided by 3600, so 09:00 to 10:30 gives
            ' 1.5. The inner joins drop bookings with no theatre or patient row. A missing surgery
            ' or subtype only leaves those columns NULL.
            Return GetDataTable("SELECT h.thc_desc AS theatredesc, b.tb_slno AS tbslno, b.tbd_date AS bookdate, (EXTRACT(EPOCH FROM b.tbd_enddate - b.tbd_date) / 3600)::float8 AS hours, " &
                                "b.pt_no AS patientno, p.ptc_ptname AS patientname, p.ptc_sex AS sex, p.ptn_yearage AS age, s.src_desc AS surgery, " &
                                "b.tbc_anaesthesia AS anesthesiatype, b.tbc_remarks AS remarks, st.stc_desc AS surgerytype " &
                                "FROM theatre_bookings b JOIN theatres h ON h.th_code = b.th_code JOIN patients p ON p.pt_no = b.pt_no " &
                                "LEFT JOIN surgeries s ON s.sr_code = b.sr_code LEFT JOIN surgery_subtypes st ON st.st_code = s.st_code " &
                                "WHERE b.tbd_date >= @p1 AND b.tbd_date < @p2 AND (@p0 = '' OR b.th_code = @p0) ORDER BY h.thc_desc, b.tbd_date",
                                Theatre, FromDate.Date, ToDate.Date.AddDays(1))
        End Function

        ' A row for each crew member and each diagnosis of the bookings TbSlNos ('1','2').
        Public Function GetAnaestAndSurgensForBookingInfo(ByVal HoCode As String, ByVal TbSlNos As String) As DataTable
            ' CObj makes the code array a single argument. Passed bare, the String() would itself
            ' become the ParamArray and each code its own parameter. Both SELECTs return eleven
            ' columns: crew rows have the diagnosis columns NULL, and diagnosis rows have the crew
            ' columns NULL. An empty list matches no booking.
            Return GetDataTable("SELECT c.tb_slno, c.tbc_type AS emptype, c.tbc_role AS surgentype, d.doc_name AS surgenname, n.nr_name AS nursename, " &
                                "u.usc_name AS otherstaff, c.eq_code AS equipmentcode, e.eq_name AS equipmentname, NULL AS icc_desc, NULL AS diaglevel, NULL AS diagtype " &
                                "FROM booking_crew c LEFT JOIN doctors d ON d.do_code = c.do_code LEFT JOIN nurses n ON n.nr_slno = c.nr_slno " &
                                "LEFT JOIN users u ON u.us_code = c.us_code LEFT JOIN equipment e ON e.eq_code = c.eq_code WHERE c.tb_slno::text = ANY(@p0) " &
                                "UNION ALL SELECT g.tb_slno, NULL, NULL, NULL, NULL, NULL, NULL, NULL, i.icc_desc, g.diaglevel, g.diagtype " &
                                "FROM booking_diagnoses g JOIN icd_codes i ON i.ic_code = g.ic_code WHERE g.tb_slno::text = ANY(@p0)", CObj(SplitCodes(TbSlNos)))
        End Function

        Public Function GetPendingApprovalRequests() As String
            ' COUNT(*) without GROUP BY always yields exactly one row, so Rows(0)(0) exists, and
            ' no pending booking gives "0".
            Return GetDataTable("SELECT COUNT(*) FROM theatre_bookings WHERE tbc_approvalstatus = 'P'").Rows(0)(0).ToString
        End Function

        Public Function GetParamForResourcesAvailability() As DataTable
            Return GetDataTable("SELECT surgeonavail, anaesavail, scrubnurseavail, cirnurseavail, equipavail FROM resource_availability")
        End Function

        Public Function GetDocAvailability(ByVal TbSlNo As String, ByVal DoCode As String) As DataTable
            ' The doctor code binds as @p1 inside the join condition, so only crew rows of that
            ' doctor survive.
            Return GetBookingClashes(TbSlNo, "d.doc_name", "JOIN doctors d ON d.do_code = c.do_code AND d.do_code = @p1", DoCode)
        End Function

        Public Function GetNursesAvailability(ByVal TbSlNo As String, ByVal NrSlNo As String) As DataTable
            ' The crew type is returned as well, so the caller can tell how the nurse is booked.
            ' The serial is compared as text.
            Return GetBookingClashes(TbSlNo, "n.nr_name, c.tbc_type", "JOIN nurses n ON n.nr_slno = c.nr_slno AND n.nr_slno::text = @p1", NrSlNo)
        End Function

        Public Function GetEquipmentAvailability(ByVal TbSlNo As String, ByVal EqCode As String) As DataTable
            Return GetBookingClashes(TbSlNo, "e.eq_name", "JOIN equipment e ON e.eq_code = c.eq_code AND e.eq_code = @p1", EqCode)
        End Function

        ' The other bookings of one resource (ResourceJoin, on crew row c, with its code as @p1) whose time overlaps booking TbSlNo.
        Private Function GetBookingClashes(ByVal TbSlNo As String, ByVal ResourceColumns As String, ByVal ResourceJoin As String, ByVal Code As String) As DataTable
            ' The overlap test is strict on both ends. If the current booking runs 09:00 to 11:00,
            ' one from 10:00 to 11:30 clashes but one from 11:00 to 12:00 does not. b.tb_slno <>
            ' cur.tb_slno keeps a booking from clashing with itself, and an unknown TbSlNo yields
            ' no rows. ResourceColumns and ResourceJoin are spliced into the SQL text as given.
            Return GetDataTable("SELECT " & ResourceColumns & ", p.pt_no, p.ptc_title, p.ptc_ptname, p.ptc_sex, p.ptn_yearage, p.ptn_monthage, p.ptn_dayage, " &
                                "s.src_desc AS surgeryname, st.stc_desc AS surgerytype, b.tbd_date, b.tbd_enddate " &
                                "FROM theatre_bookings cur JOIN theatre_bookings b ON b.tb_slno <> cur.tb_slno AND b.tbd_date < cur.tbd_enddate AND b.tbd_enddate > cur.tbd_date " &
                                "JOIN booking_crew c ON c.tb_slno = b.tb_slno " & ResourceJoin & " JOIN patients p ON p.pt_no = b.pt_no " &
                                "LEFT JOIN surgeries s ON s.sr_code = b.sr_code LEFT JOIN surgery_subtypes st ON st.st_code = s.st_code " &
                                "WHERE cur.tb_slno::text = @p0 ORDER BY b.tbd_date", TbSlNo, Code)
        End Function

    End Class
End Namespace
