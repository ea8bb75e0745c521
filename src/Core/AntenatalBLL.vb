Imports Cylaza.Mediware.CAS.Domain
Imports System.Reflection
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core
    Public Class AntenatalBLL

        ' The card of that consultation. The page passes the consultation's key alone; the other arguments are empty and not applied.
        Public Function LoadAntenatalNotes(ByVal lngOpnKey As Long, ByVal strArg1 As String, ByVal strArg2 As String, ByVal dtArg1 As Date, ByVal dtArg2 As Date, ByVal strArg3 As String) As DataTable
            ' Since opn_key is the card's conflict key in SaveAntenatalCard, at most one row comes
            ' back, and none before the card is first saved. SELECT * gives the table's own
            ' lower-case column names.
            Return GetDataTable("SELECT * FROM antenatal_card WHERE opn_key = @p0", lngOpnKey)
        End Function

        ' The patient's course rows from the consultations from lngStartOpnKey on (lngOpnKey 0: any consultation). The page passes "N" as strFlag.
        Public Function LoadAntenatalCourse(ByVal lngOpnKey As Long, ByVal strPatientNo As String, ByVal strFlag As String, ByVal lngStartOpnKey As Long) As DataTable
            ' Aliases are quoted so the DataTable keeps upper-case column names, which PostgreSQL
            ' would otherwise fold to lower case. Saved 'T' and Removed 'F' mark each row as
            ' stored and not deleted. Example: for consultations 40, 55 and 70 with start key 40,
            ' lngOpnKey 0 returns the rows of all three in ac_slno order, while lngOpnKey 55
            ' returns only the rows of 55.
            Return GetDataTable("SELECT c.ac_slno AS ""AC_SLNO"", to_char(c.ac_date, 'DD/MM/YYYY') AS ""AC_DATE"", c.ac_weight::text AS ""AC_WEIGHT"", c.ac_bp AS ""AC_BP"", c.acc_ut AS ""ACC_UT"", " &
                "c.ac_presentn AS ""AC_PRESENTN"", c.ac_fh AS ""AC_FH"", c.ac_comm AS ""AC_COMM"", c.acc_complaints AS ""ACC_COMPLAINTS"", c.opn_key, 'T' AS ""Saved"", 'F' AS ""Removed"" " &
                "FROM antenatal_course c JOIN op_consultation o ON o.opn_key = c.opn_key " &
                "WHERE o.patient_no = @p0 AND c.opn_key >= @p1 AND (@p2 = 0 OR c.opn_key = @p2) ORDER BY c.ac_slno", strPatientNo, lngStartOpnKey, lngOpnKey)
        End Function

        ' The same for the investigation rows.
        Public Function LoadObstetricsRemarks(ByVal lngOpnKey As Long, ByVal strPatientNo As String, ByVal lngStartOpnKey As Long) As DataTable
            ' Bound as in LoadAntenatalCourse: @p2 = 0 takes every consultation from the start key
            ' on, and any other value takes only that consultation, ordered by orn_slno.
            Return GetDataTable("SELECT r.orn_slno AS ""ORN_SLNo"", to_char(r.ord_date, 'DD/MM/YYYY') AS ""ORD_DATE"", r.orc_haemoglobin AS ""ORC_HAEMOGLOBIN"", r.orc_platelet AS ""ORC_PLATELET"", " &
                "r.orc_bt AS ""ORC_BT"", r.orc_ct AS ""ORC_CT"", r.orc_hbsag AS ""ORC_HBSAG"", r.orc_vrdl AS ""ORC_VRDL"", r.orc_hiv AS ""ORC_HIV"", r.orc_tsh AS ""ORC_TSH"", " &
                "r.orc_gtt AS ""ORC_GTT"", r.orc_rbs AS ""ORC_RBS"", r.opn_key AS ""OPN_KEY"", 'T' AS ""Saved"", 'F' AS ""Removed"" " &
                "FROM obstetrics_remarks r JOIN op_consultation o ON o.opn_key = r.opn_key " &
                "WHERE o.patient_no = @p0 AND r.opn_key >= @p1 AND (@p2 = 0 OR r.opn_key = @p2) ORDER BY r.orn_slno", strPatientNo, lngStartOpnKey, lngOpnKey)
        End Function

        ' Stores the card of the visit's consultation (made where it has none yet) and replaces that consultation's rows, in one transaction.
        ' On the card's first save its start key is that of the patient's latest earlier card, else this consultation's own.
        Public Function SaveAntenatalCard(ByVal opConsult As OpConsultDto, ByVal card As AntenatalDTO) As Boolean
            ' Any failure is logged and reported as False instead of being thrown, so the caller
            ' sees only the Boolean.
            Try
                ' Leaving the Using without Commit disposes the open transaction, which rolls it
                ' back. A failure part way therefore stores neither the consultation nor any card
                ' row.
                Using con As NpgsqlConnection = OpenConnection(), trn As NpgsqlTransaction = con.BeginTransaction()
                    ' DO UPDATE rewrites visit_slno with its own value so that RETURNING also
                    ' yields the existing row's opn_key on a conflict; DO NOTHING would return no
                    ' row there. An existing consultation keeps its visit_date and user_code.
                    Dim lngOpnKey As Long = NewCommand(con, "INSERT INTO op_consultation (doctor_code, visit_slno, patient_no, visit_date, user_code) VALUES (@p0, @p1, @p2, @p3, @p4) " &
                        "ON CONFLICT (visit_slno, patient_no, doctor_code) DO UPDATE SET visit_slno = EXCLUDED.visit_slno RETURNING opn_key",
                        opConsult.DoctorCode, opConsult.VisitSlNo, opConsult.PatientNo, opConsult.VisitDate, opConsult.UserCode).ExecuteScalar()

                    With card
                        ' The update list leaves out ann_startopnkey, so the first save fixes it.
                        ' Example: if cards exist on consultations 40 (start 40) and 55 (start
                        ' 40), saving 70 takes start 40 from card 55; with no earlier card, the
                        ' start is 70. UPT, LMP or EDD left at Date.MinValue are stored as NULL.
                        NewCommand(con, "INSERT INTO antenatal_card (opn_key, ann_startopnkey, anc_husname, anc_maturity, menstrual, and_phyexamdate, gravida, para, tot_abortion, tot_live_birth, lmp, edd, bg_code, anc_ict, " &
                            "anc_maritalhist, us_fl, anc_usg1, anc_usg2, anc_usg3, anc_usg4, anc_usg5, anc_medicalhist, anc_pastsurgical, anc_allergies, anc_others, da_antenotes, anc_review, anc_obstetricschart) " &
                            "VALUES (@p0, COALESCE((SELECT a.ann_startopnkey FROM antenatal_card a JOIN op_consultation o ON o.opn_key = a.opn_key WHERE o.patient_no = @p1 AND a.opn_key < @p0 ORDER BY a.opn_key DESC LIMIT 1), @p0), " &
                            "@p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27) " &
                            "ON CONFLICT (opn_key) DO UPDATE SET (anc_husname, anc_maturity, menstrual, and_phyexamdate, gravida, para, tot_abortion, tot_live_birth, lmp, edd, bg_code, anc_ict, " &
                            "anc_maritalhist, us_fl, anc_usg1, anc_usg2, anc_usg3, anc_usg4, anc_usg5, anc_medicalhist, anc_pastsurgical, anc_allergies, anc_others, da_antenotes, anc_review, anc_obstetricschart) = " &
                            "(EXCLUDED.anc_husname, EXCLUDED.anc_maturity, EXCLUDED.menstrual, EXCLUDED.and_phyexamdate, EXCLUDED.gravida, EXCLUDED.para, EXCLUDED.tot_abortion, EXCLUDED.tot_live_birth, " &
                            "EXCLUDED.lmp, EXCLUDED.edd, EXCLUDED.bg_code, EXCLUDED.anc_ict, EXCLUDED.anc_maritalhist, EXCLUDED.us_fl, EXCLUDED.anc_usg1, EXCLUDED.anc_usg2, EXCLUDED.anc_usg3, EXCLUDED.anc_usg4, " &
                            "EXCLUDED.anc_usg5, EXCLUDED.anc_medicalhist, EXCLUDED.anc_pastsurgical, EXCLUDED.anc_allergies, EXCLUDED.anc_others, EXCLUDED.da_antenotes, EXCLUDED.anc_review, EXCLUDED.anc_obstetricschart)",
                            lngOpnKey, opConsult.PatientNo, .HusName, .ML, .PastMc, .UPT, .Gravida, .Para, .TotalAbortions, .TotallivBirth, .LMP, .EDD, .BG_CODE, .ICT,
                            .ANC_MARITALHIST, .USFL, .ANC_USG1, .ANC_USG2, .ANC_USG3, .ANC_USG4, .ANC_USG5, .MedicalHistory, .ANC_PASTSURGICAL, .ANC_ALLERGIES, .DisccusionOthers, .AntenatalNotes, .ANC_REVIEW, .ANC_OBSTETRICSCHART).ExecuteNonQuery()
                    End With

                    ' Deleting and then inserting replaces this consultation's course rows with
                    ' the grid's, so deleted rows disappear and edited rows are rewritten. ac_slno
                    ' is not given, so its value comes from the table.
                    NewCommand(con, "DELETE FROM antenatal_course WHERE opn_key = @p0", lngOpnKey).ExecuteNonQuery()
                    For Each course As AntenatalCourseDTO In card.lstAntenatalcourse.Where(Function(c) Not c.Removed)
                        ' OnExamination goes to ac_comm and Advice to acc_complaints, which
                        ' LoadAntenatalCourse returns as AC_COMM and ACC_COMPLAINTS.
                        NewCommand(con, "INSERT INTO antenatal_course (opn_key, ac_date, ac_weight, ac_bp, acc_ut, ac_presentn, ac_fh, ac_comm, acc_complaints) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                            lngOpnKey, course.Coursedate, course.Weight, course.BP, course.UT, course.Presentation, course.FH, course.OnExamination, course.Advice).ExecuteNonQuery()
                    Next

                    ' Investigation rows are replaced the same way. A row's own OPN_KEY is not
                    ' written; every row takes this consultation's key.
                    NewCommand(con, "DELETE FROM obstetrics_remarks WHERE opn_key = @p0", lngOpnKey).ExecuteNonQuery()
                    For Each remark As ObstetricsRemarks In card.ObsterticsRemarksList.Where(Function(r) Not r.Removed)
                        NewCommand(con, "INSERT INTO obstetrics_remarks (opn_key, ord_date, orc_haemoglobin, orc_platelet, orc_bt, orc_ct, orc_hbsag, orc_vrdl, orc_hiv, orc_tsh, orc_gtt, orc_rbs) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                            lngOpnKey, remark.ORD_DATE, remark.ORC_HAEMOGLOBIN, remark.ORC_PLATELET, remark.ORC_BT, remark.ORC_CT, remark.ORC_HBSAG, remark.ORC_VRDL, remark.ORC_HIV, remark.ORC_TSH, remark.ORC_GTT, remark.ORC_RBS).ExecuteNonQuery()
                    Next
                    ' Commit comes after all four tables are written, so the consultation, card,
                    ' course and investigation rows are stored together.
                    trn.Commit()
                End Using
                Return True
            Catch ex As Exception
                Dim iGenFunction As New GenFunction
                ' The log line names this method through reflection; user and module are left
                ' empty.
                iGenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message, ex, "", "")
                Return False
            End Try
        End Function
    End Class
End Namespace
