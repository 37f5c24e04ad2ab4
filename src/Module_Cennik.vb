' Writes one semicolon-separated price list row for a product set and uploads up to three of its
' pictures over FTP. Zestawy_Towaru first works out how many whole sets the components' available
' stock covers. It skips the set when that count is not above zero. Otherwise it builds the row
' with picture placeholders and fills them with HTTP links while uploading pictures, taken from
' picture link records or from a configured attribute. It then blanks any placeholders left and
' writes the row; Pole_CSV quotes the free-text fields. Progress goes to the status bar, a tray
' balloon, the log writer and Form_Status_Dodaj_Opis.
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4

Module Module_Cennik
    ''' <summary>
    ''' pom_row0 must carry the product ids, Twr_Kod and every output column read below. writeFile
    ''' gets the row, and writeFileLOG gets one timestamped line per step. The method sets form
    ''' controls directly, so it belongs on the form's thread. blad is ByVal: text set on failure
    ''' changes only this call's messages, and the caller's value is what the success messages
    ''' append.
    ''' </summary>
    Sub Zestawy_Towaru(ByVal _me As Form1, ByRef writeFile As System.IO.TextWriter, ByVal blad As String, ByVal FOTO_Linki As Boolean, ByRef writeFileLOG As System.IO.TextWriter, ByVal pom_row0 As DataRow)

        Try
            ' Each row is one component of the set: its quantity per set and its available stock,
            ' summed from dbo.JK_Dostepne_TWR for the current date and turned to 0 by ISNULL when
            ' the function yields nothing.
            Dim pole As String = "CDN.ZestawyTwr.ZTw_Kod, CDN.ZestawyTwrSkladniki.ZTS_Ilosc, ISNULL ((SELECT     SUM(TwI_Dostepne) AS Expr1 FROM         dbo.JK_Dostepne_TWR(GETDATE(), CDN.ZestawyTwrSkladniki.ZTS_TwrId) AS JK_Dostepne_TWR_1), 0) AS dost"
            Dim Tabela2 As String = "CDN.ZestawyTwr INNER JOIN CDN.ZestawyTwrSkladniki ON CDN.ZestawyTwr.ZTw_ZTwId = CDN.ZestawyTwrSkladniki.ZTS_ZTwId"
            Dim Where As String = " (CDN.ZestawyTwr.ZTw_TwrId = " & pom_row0("twr_twrid") & ")"
            Dim pom_tab2 As DataTable = Tabela_Select(pole, Tabela2, Where, "", False, 0)
            ' ile keeps its default of 0 when the set has no components, so such a set gets no
            ' row.
            Dim ile As Integer
            If pom_tab2.Rows.Count > 0 Then
                ' A component's whole-set count uses integer division (\). The first row seeds ile
                ' and is met again in the loop, where JK_MIN folds each row's count into ile. E.g.
                ' 10 available at 3 per set gives 3, and 5 available at 2 per set gives 2.
                ile = pom_tab2.Rows(0)("dost") \ pom_tab2.Rows(0)("ZTS_Ilosc")
                For Each wiersz_tab As DataRow In pom_tab2.Rows
                    ile = JK_MIN(ile, wiersz_tab("dost") \ wiersz_tab("ZTS_Ilosc"))
                Next
            End If

            ' Only a set with a positive count is written; the flush below still runs for skipped
            ' sets.
            If ile > 0 Then

                _me.TSL_Status.Text = "Eksportuję zestaw towaru " & pom_row0("Twr_Kod")
                _me.NotifyIcon1.ShowBalloonTip(1500, _me.Text, "Rozpoczynam eksport danych..." & vbNewLine & vbNewLine & "Eksportuję zestaw towaru zestaw_" & pom_row0("Twr_Kod"), ToolTipIcon.Info)
                writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Eksportuję zestaw towaru zestaw_" & pom_row0("Twr_Kod"))
                Form_Status_Dodaj_Opis("Eksportuję towar zestaw_" & pom_row0("Twr_Kod"), False, "", False, False)
                ' DoEvents lets the form repaint and show the new status while this work keeps the
                ' thread busy.
                My.Application.DoEvents()

                Dim pom_opis As String = ""


                ' Fields are joined in a fixed order with ";". The name and descriptions go through
                ' Pole_CSV, so a semicolon, quote or line break in them shifts or splits no row.
                pom_opis = pom_opis & pom_row0("portal_krajowy") & ";"
                ' Field order is the column order of the output file, so adding or moving a field
                ' shifts every column after it.
                pom_opis = pom_opis & Pole_CSV(pom_row0("nazwa_produktu")) & ";"
                pom_opis = pom_opis & Pole_CSV(pom_row0("krotki_opis_produktu")) & ";"
                pom_opis = pom_opis & Pole_CSV(pom_row0("pelen_opis_produktu")) & ";"
                pom_opis = pom_opis & pom_row0("marka") & ";"

                ' The set's product number and its picture file names share the zestaw_ prefix.
                pom_opis = pom_opis & "zestaw_" & pom_row0("numer_produktu") & ";"
                ' (zdjecie), (zdjecie2) and (zdjecie3) mark the three picture link slots; none is
                ' a substring of another, so each Replace below touches only its own slot.
                pom_opis = pom_opis & "(zdjecie);"

                pom_opis = pom_opis & pom_row0("waluta") & ";"
                pom_opis = pom_opis & pom_row0("stawka_podatku") & ";"
                pom_opis = pom_opis & pom_row0("cena_netto_za_sztuke") & ";"
                pom_opis = pom_opis & pom_row0("cena_od_ilosci_ilosc1") & ";"
                pom_opis = pom_opis & pom_row0("cena_od_ilosci_cena1") & ";"
                pom_opis = pom_opis & pom_row0("cena_od_ilosci_ilosc2") & ";"
                pom_opis = pom_opis & pom_row0("cena_od_ilosci_cena2") & ";"
                pom_opis = pom_opis & pom_row0("cena_od_ilosci_ilosc3") & ";"
                pom_opis = pom_opis & pom_row0("cena_od_ilosci_cena3") & ";"
                pom_opis = pom_opis & pom_row0("ilosc_sztuk_w_opakowaniu") & ";"
                pom_opis = pom_opis & pom_row0("czas_dostawy") & ";"
                pom_opis = pom_opis & pom_row0("aktywny_do") & ";"
                pom_opis = pom_opis & pom_row0("waga") & ";"
                pom_opis = pom_opis & pom_row0("oferta_specjalna") & ";"
                pom_opis = pom_opis & pom_row0("shop_grupa_produktowID1") & ";"
                pom_opis = pom_opis & pom_row0("shop_grupa_produktowID2") & ";"
                pom_opis = pom_opis & pom_row0("shop_grupa_produktowID3") & ";"
                pom_opis = pom_opis & pom_row0("isTradeSafe") & ";"
                pom_opis = pom_opis & pom_row0("sugerowana_cena_odsprzedazy") & ";"
                pom_opis = pom_opis & pom_row0("minimalny_zakup_opakowan") & ";"
                ' ile, the count of whole sets in stock, is written here rather than a stock value
                ' from pom_row0.
                pom_opis = pom_opis & ile & ";"
                pom_opis = pom_opis & "(zdjecie2);"
                pom_opis = pom_opis & "(zdjecie3);"
                pom_opis = pom_opis & pom_row0("kod_kreskowy_ean") 'bez separatora


                ' FOTO_Linki picks the picture source: picture link records, or else binary values
                ' of the attribute named by the Kod atrybutu FOTO setting. Each branch has its own
                ' Try, so a failure ends only the picture loop and the row is still written.
                If FOTO_Linki = True Then
                    ' Create FTP request


                    Try
                        _me.TSL_Status.Text = "Eksportuję zdjęcia zestaw towaru (Linki)" & "zestaw_" & pom_row0("Twr_Kod")
                        ' Links are sorted by DBL_Lp, so the first ones in that order are
                        ' uploaded. The right outer join keeps links with no stored binary record.
                        Dim pom_tab3 As DataTable = Tabela_Select("CDN.DaneBinarneLinki.DBL_WBazie, CDN.DaneBinarneLinki.DBL_NazwaPliku, CDN.DaneBinarneLinki.DBL_Sciezka, CDN.DaneBinarne.DAB_Wartosc", "CDN.DaneBinarne RIGHT OUTER JOIN CDN.DaneBinarneLinki ON CDN.DaneBinarne.DAB_DABID = CDN.DaneBinarneLinki.DBL_DabId", "(CDN.DaneBinarneLinki.DBL_TwrID = " & pom_row0("Twr_TwrID") & ")", "DBL_Lp", False, 0)
                        ' The upper index is JK_MIN of the last row index and 2, matching the
                        ' three cases and three slots below.
                        For X As Integer = 0 To JK_MIN(pom_tab3.Rows.Count - 1, 2)
                            _me.NotifyIcon1.ShowBalloonTip(1500, _me.Text, "Rozpoczynam eksport zdjęcia zestaw towaru (Linki) ..." & vbNewLine & vbNewLine & "Eksportuję zdjęcia towaru (Linki) zestaw_" & pom_row0("Twr_Kod") & " => " & pom_tab3.Rows(X)("DBL_NazwaPliku").ToString, ToolTipIcon.Info)
                            writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Eksportuję zdjęcia towaru (Linki) zestaw_" & pom_row0("Twr_Kod") & " => " & pom_tab3.Rows(X)("DBL_NazwaPliku").ToString)
                            Form_Status_Dodaj_Opis("Eksportuję zdjęcia towaru (Linki) zestaw_" & pom_row0("Twr_Kod") & " => " & pom_tab3.Rows(X)("DBL_NazwaPliku").ToString, False, "", False, False)
                            My.Application.DoEvents()
                            Dim pom_file_name As String = ""
                            Dim pom_file_http As String = ""
                            ' Picture number n is X + 1. The FTP target and the HTTP link are both
                            ' address, directory and zestaw_<Twr_Kod>_<n>.jpg, with each part from
                            ' its own setting passed through JK_LastChar with "/". E.g. X = 1 puts
                            ' a link ending zestaw_<Twr_Kod>_2.jpg into (zdjecie2).
                            Select Case X
                                Case 0
                                    pom_file_name = JK_LastChar(Rejestr_Odczytaj("Adres FTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog FTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_1.jpg"
                                    pom_file_http = JK_LastChar(Rejestr_Odczytaj("Adres HTTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog HTTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_1.jpg"
                                    ' The slot is filled before the upload starts, so if the
                                    ' upload then throws, the row keeps this link.
                                    pom_opis = pom_opis.Replace("(zdjecie)", pom_file_http)
                                Case 1
                                    pom_file_name = JK_LastChar(Rejestr_Odczytaj("Adres FTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog FTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_2.jpg"
                                    pom_file_http = JK_LastChar(Rejestr_Odczytaj("Adres HTTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog HTTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_2.jpg"
                                    pom_opis = pom_opis.Replace("(zdjecie2)", pom_file_http)
                                Case 2
                                    pom_file_name = JK_LastChar(Rejestr_Odczytaj("Adres FTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog FTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_3.jpg"
                                    pom_file_http = JK_LastChar(Rejestr_Odczytaj("Adres HTTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog HTTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_3.jpg"
                                    pom_opis = pom_opis.Replace("(zdjecie3)", pom_file_http)
                            End Select
                            Dim reqFTP As System.Net.FtpWebRequest
                            reqFTP = System.Net.FtpWebRequest.Create(pom_file_name)
                            reqFTP.Credentials = New System.Net.NetworkCredential(Rejestr_Odczytaj("Użytkownik FTP zdjęcia", False).ToString, Rejestr_Odczytaj("Hasło FTP zdjęcia", False).ToString)
                            reqFTP.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                            ' Timeout is in milliseconds, so getting the request stream waits at
                            ' most 10 seconds.
                            reqFTP.Timeout = 10000
                            reqFTP.Proxy = Nothing
                            ' Active mode only when the setting reads TAK in any letter case;
                            ' every other value uses passive mode.
                            reqFTP.UsePassive = IIf(Rejestr_Odczytaj("FTP zdjęcia active <Tak/Nie>", False).ToString.ToUpper = "TAK", False, True)

                            Dim img() As Byte
                            ' DBL_WBazie = 1 takes the bytes from the joined binary value; any
                            ' other value reads the file at DBL_Sciezka from disk.
                            If pom_tab3.Rows(X)("DBL_WBazie") = 1 Then
                                img = pom_tab3.Rows(X)("DAB_Wartosc")
                            Else
                                img = System.IO.File.ReadAllBytes(pom_tab3.Rows(X)("DBL_Sciezka").ToString)
                            End If

                            ' The bytes go out through the request stream, and closing it ends the
                            ' transfer of this file.
                            Dim reqStream As System.IO.Stream = reqFTP.GetRequestStream
                            reqStream.Write(img, 0, img.Length)
                            reqStream.Close()
                            reqStream.Dispose()
                            _me.NotifyIcon1.ShowBalloonTip(1500, _me.Text, "Zakończono eksport zdjęcia towaru (Linki)." & vbNewLine & vbNewLine & blad, ToolTipIcon.Info)
                            writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport zdjęcia towaru (Linki)." & blad)
                            Form_Status_Dodaj_Opis("Zakończono eksport zdjęcia towaru (Linki)." & blad, False, "", False, False)
                            My.Application.DoEvents()

                        Next
                    Catch ex As Exception
                        ' Any exception ends the picture loop. Pictures after the failing one are
                        ' not uploaded, and their slots are blanked before the row is written. The
                        ' balloon stays far longer than the 1500 ms progress ones.
                        blad = "Eksport z błędami!" & vbNewLine & ex.Message
                        _me.NotifyIcon1.ShowBalloonTip(150000, _me.Text, "Zakończono eksport zdjęcia towaru (Linki)." & vbNewLine & vbNewLine & blad, ToolTipIcon.Info)
                        writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport zdjęcia towaru (Linki)." & blad)
                        Form_Status_Dodaj_Opis("#CZakończono eksport zdjęcia towaru (Linki)." & blad, False, "", False, False)
                    End Try
                Else
                    Try
                        _me.TSL_Status.Text = "Eksportuję zdjęcia towaru (Atrybuty)" & "zestaw_" & pom_row0("Twr_Kod")
                        ' Only attributes whose definition code equals the setting, upper-cased
                        ' and trimmed, are read. Single quotes are doubled so the value stays one
                        ' SQL string literal. No sort order is passed, so which pictures come
                        ' first follows the query.
                        Dim pom_tab3 As DataTable = Tabela_Select("DAB_Wartosc, DAB_NazwaPliku", "CDN.TwrAtrybuty INNER JOIN CDN.DaneBinarne ON CDN.TwrAtrybuty.TwA_DABID = CDN.DaneBinarne.DAB_DABID INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId", "(CDN.TwrAtrybuty.TwA_TwrId = " & pom_row0("Twr_TwrID") & ") AND (CDN.DefAtrybuty.DeA_Kod = '" & Rejestr_Odczytaj("Kod atrybutu FOTO", False).ToString.ToUpper.Trim.Replace("'", "''") & "')", "", False, 0)
                        For X As Integer = 0 To JK_MIN(pom_tab3.Rows.Count - 1, 2)
                            _me.NotifyIcon1.ShowBalloonTip(1500, _me.Text, "Rozpoczynam eksport zdjęcia towaru (Atrybuty) ..." & vbNewLine & vbNewLine & "Eksportuję zdjęcia towaru (Atrybuty) zestaw_" & pom_row0("Twr_Kod") & " => " & pom_tab3.Rows(X)("DAB_NazwaPliku").ToString, ToolTipIcon.Info)
                            writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Eksportuję zdjęcia towaru (Atrybuty) zestaw_" & pom_row0("Twr_Kod") & " => " & pom_tab3.Rows(X)("DAB_NazwaPliku").ToString)
                            Form_Status_Dodaj_Opis("Eksportuję zdjęcia towaru (Atrybuty) zestaw_" & pom_row0("Twr_Kod") & " => " & pom_tab3.Rows(X)("DAB_NazwaPliku").ToString, False, "", False, False)
                            My.Application.DoEvents()
                            Dim pom_file_name As String = ""
                            Dim pom_file_http As String = ""
                            Select Case X
                                Case 0
                                    pom_file_name = JK_LastChar(Rejestr_Odczytaj("Adres FTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog FTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_1.jpg"
                                    pom_file_http = JK_LastChar(Rejestr_Odczytaj("Adres HTTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog HTTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_1.jpg"
                                    pom_opis = pom_opis.Replace("(zdjecie)", pom_file_http)
                                Case 1
                                    pom_file_name = JK_LastChar(Rejestr_Odczytaj("Adres FTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog FTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_2.jpg"
                                    pom_file_http = JK_LastChar(Rejestr_Odczytaj("Adres HTTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog HTTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_2.jpg"
                                    pom_opis = pom_opis.Replace("(zdjecie2)", pom_file_http)
                                Case 2
                                    pom_file_name = JK_LastChar(Rejestr_Odczytaj("Adres FTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog FTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_3.jpg"
                                    pom_file_http = JK_LastChar(Rejestr_Odczytaj("Adres HTTP zdjęcia", False), "/") & JK_LastChar(Rejestr_Odczytaj("Katalog HTTP zdjęcia", False), "/") & "zestaw_" & pom_row0("Twr_Kod") & "_3.jpg"
                                    pom_opis = pom_opis.Replace("(zdjecie3)", pom_file_http)
                            End Select
                            Dim reqFTP As System.Net.FtpWebRequest
                            reqFTP = System.Net.FtpWebRequest.Create(pom_file_name)
                            reqFTP.Credentials = New System.Net.NetworkCredential(Rejestr_Odczytaj("Użytkownik FTP zdjęcia", False).ToString, Rejestr_Odczytaj("Hasło FTP zdjęcia", False).ToString)
                            reqFTP.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                            reqFTP.Timeout = 10000
                            reqFTP.Proxy = Nothing
                            reqFTP.UsePassive = IIf(Rejestr_Odczytaj("FTP zdjęcia active <Tak/Nie>", False).ToString.ToUpper = "TAK", False, True)

                            Dim img() As Byte
                            ' Unlike the link branch, bytes come only from the joined binary
                            ' value; the inner join drops attributes with no binary record.
                            img = pom_tab3.Rows(X)("DAB_Wartosc")

                            Dim reqStream As System.IO.Stream = reqFTP.GetRequestStream
                            reqStream.Write(img, 0, img.Length)
                            reqStream.Close()
                            reqStream.Dispose()

                            _me.NotifyIcon1.ShowBalloonTip(1500, _me.Text, "Zakończono eksport zdjęcia towaru (Atrybuty)." & vbNewLine & vbNewLine & blad, ToolTipIcon.Info)
                            writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport zdjęcia towaru (Atrybuty)." & blad)
                            Form_Status_Dodaj_Opis("Zakończono eksport zdjęcia towaru (Atrybuty)." & blad, False, "", False, False)
                            My.Application.DoEvents()
                        Next

                    Catch ex As Exception
                        blad = "Eksport z błędami!" & vbNewLine & ex.Message
                        _me.NotifyIcon1.ShowBalloonTip(150000, _me.Text, "Zakończono eksport zdjęcia towaru (Atrybuty)." & vbNewLine & vbNewLine & blad, ToolTipIcon.Info)
                        writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport zdjęcia towaru (Atrybuty)." & blad)
                        Form_Status_Dodaj_Opis("#CZakończono eksport zdjęcia towaru (Atrybuty)." & blad, False, "", False, False)
                    End Try
                End If
                ' Slots no upload filled, because there were fewer than three pictures or the loop
                ' failed, become empty fields, so the column count stays the same.
                pom_opis = pom_opis.Replace("(zdjecie)", "")
                pom_opis = pom_opis.Replace("(zdjecie2)", "")
                pom_opis = pom_opis.Replace("(zdjecie3)", "")


                ' One line per exported set.
                writeFile.WriteLine(pom_opis)

            End If
            ' The flush runs after every call, exported or not, so rows written so far reach the
            ' file.
            writeFile.Flush()
        Catch ex As System.IO.IOException
            ' Only IOException is caught here, e.g. from writing the row or the log; other
            ' exceptions outside the picture Try blocks go to the caller.
            blad = "Eksport z błędami!" & vbNewLine & ex.Message
            _me.NotifyIcon1.ShowBalloonTip(150000, _me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & blad, ToolTipIcon.Info)
            writeFileLOG.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych." & blad)
            Form_Status_Dodaj_Opis("#CZakończono eksport danych." & blad, False, "", False, False)
        End Try
    End Sub

    ''' <summary>
    ''' A price list field as the CSV needs it: a value that holds the separator, a quote or a line
    ''' break goes in quotes, with its own quotes doubled.
    ''' </summary>
    Function Pole_CSV(ByVal Wartosc As Object) As String
        ' DBNull turns into an empty string here, and numbers into their text, so any column value
        ' can be passed.
        Dim Tekst As String = Wartosc.ToString
        ' Text with none of the separator, quote, CR or LF is returned unchanged.
        If Tekst.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return Tekst
        ' E.g. Kabel; 2m becomes "Kabel; 2m", and 5" rura becomes "5"" rura", so a reader
        ' splitting on ";" keeps each as one field.
        Return """" & Tekst.Replace("""", """""") & """"
    End Function

End Module
