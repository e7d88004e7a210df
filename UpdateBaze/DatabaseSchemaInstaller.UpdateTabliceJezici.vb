' Upgrades a SQLite database's language tables and related settings tables to a newer layout,
' driven by a list of existing tables that the caller passes in. A single pass over those rows
' records which tables exist. For the Jezici row, the same pass adds missing columns and seeds
' missing label keys in Rijeci for every language. After the pass, each table that was not seen is
' created, and the number-word tables are filled with default words per language. All statements
' go through the caller's SQLiteCommand, whose CommandText is overwritten before every execution,
' so the steps run strictly one after another. The result is an empty string on success or the
' message of the exception that stopped the run.
Imports System.Data.SQLite

Partial Public Class DatabaseSchemaInstaller

    ''' <summary>
    ''' Each row of redovi is read by position. Column 0 is matched against table names, and for the
    ''' Jezici row the text of column 1 is searched for column names, so the caller must pass rows
    ''' shaped that way. dbKomanda must already be bound to an open connection. This method only
    ''' replaces its CommandText and executes it. Returns "" when every step succeeds, otherwise the
    ''' message of the exception that reached the outer handler.
    ''' </summary>
    Private Function UpdateTabliceJezici(redovi As DataRow(), dbKomanda As SQLiteCommand) As String
        ' Stays empty unless the outer Catch records an error message, so an empty return means
        ' success.
        Dim res As String = String.Empty
        ' One flag per table or group of tables found in redovi. A flag still False after the loop
        ' means the matching tables are created further down.
        Dim ima_Sucelje As Boolean
        Dim ima_Predlošci As Boolean
        Dim Ima_IznosiBroj As Boolean
        Dim ima_Opcije As Boolean
        Dim ima_OpcijeOperater As Boolean
        Dim ima_Gdpr As Boolean
        ' Holds each ExecuteScalar result. It is reused by every count query and converted with
        ' CInt, since SQLite returns the count as a 64-bit integer object.
        Dim rezultat As Object = Nothing
        Try
            ' Apart from the Jezici row, the loop only sets flags, so the table creation below
            ' does not depend on the order of the rows.
            For i As Integer = 0 To redovi.Length - 1
                Select Case redovi(i)(0).ToString()
                    Case "Sucelje" : ima_Sucelje = True
                    ' Any one of these names sets the shared flag, so the four template tables are
                    ' created below only when none of them is listed.
                    Case "PredlozakPonuda", "PredlozakNarudzbenica", "PredlozakOtpremnica ", "PredlozakFaktura" : ima_Predlošci = True
                    Case "IznosiBroj" : Ima_IznosiBroj = True
                    Case "Opcije" : ima_Opcije = True
                    ' The operater flag is also set when only OpcijeTvrtka is listed, which skips
                    ' the whole OpcijeLokalno/OpcijeOperater block.
                    Case "OpcijeTvrtka", "OpcijeOperater" : ima_OpcijeOperater = True
                    Case "GDPR" : ima_Gdpr = True
                    Case "Jezici"
                        ' This is a plain substring test on the column-1 text, so any occurrence
                        ' of "GID" there counts as the column already existing. When it is added,
                        ' existing rows take the default -1 and only rows named 'Hrvatski' are set
                        ' to 17.
                        If Not redovi(i)(1).ToString().Contains("GID") Then
                            dbKomanda.CommandText = "ALTER TABLE Jezici ADD GID INTEGER DEFAULT -1"
                            dbKomanda.ExecuteNonQuery()
                            dbKomanda.CommandText = "UPDATE Jezici SET GID = 17 WHERE Naziv='Hrvatski'"
                            dbKomanda.ExecuteNonQuery()
                        End If
                        ' This block must run after the GID block, because both of its updates
                        ' filter on GID. After the column is added with an empty default, the two
                        ' updates split the rows into two groups.
                        If Not redovi(i)(1).ToString().Contains("Veznik") Then
                            dbKomanda.CommandText = "ALTER TABLE Jezici ADD Veznik TEXT NOT NULL DEFAULT ''"
                            dbKomanda.ExecuteNonQuery()
                            ' A row receives 'i' when its Naziv is one of the listed names or its
                            ' GID is one of the listed codes.
                            dbKomanda.CommandText = "UPDATE Jezici SET Veznik = 'i' WHERE Naziv IN ('Hrvatski' ,'Srpski', 'Bosanski','Makedonski', 'Slovenski') OR GID IN (17, 68, 51,72)"
                            dbKomanda.ExecuteNonQuery()
                            ' This is the complement: rows whose name and GID are both outside the
                            ' lists get 'and'. For example, Naziv 'Engleski' with GID -1 matches
                            ' neither list and ends up with 'and'. A row with a NULL GID satisfies
                            ' neither filter, because NOT IN on NULL is not true, and keeps ''.
                            dbKomanda.CommandText = "UPDATE Jezici SET Veznik = 'and' WHERE Naziv NOT IN ('Hrvatski' ,'Srpski', 'Bosanski','Makedonski', 'Slovenski') AND GID NOT IN (17, 68, 51,72)"
                            dbKomanda.ExecuteNonQuery()

                        End If

                        ' Seeding Rijeci only makes sense with at least one language, because
                        ' every insert below copies one row per Jezici.ID. With zero languages
                        ' nothing is inserted.
                        dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Jezici),0)"
                        rezultat = dbKomanda.ExecuteScalar()
                        If rezultat IsNot Nothing AndAlso Not rezultat.Equals(DBNull.Value) Then
                            Try

                                ' Everything from here to its Catch sits in an inner Try whose
                                ' Catch discards the exception. A failed statement, for example
                                ' when Rijeci is missing, silently skips the remaining seeds
                                ' without touching res, and the loop moves on to the next row.
                                If CInt(rezultat) > 0 Then
                                    ' Each block follows the same pattern: count Rijeci rows with
                                    ' the given Sta key across all languages, and insert defaults
                                    ' only when that count is zero. Because the count is global, a
                                    ' key present for one language is never added for languages
                                    ' that lack it. For example, with three languages and one
                                    ' 'DatumIsporuke' row the count is 1 and no insert happens.
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'DatumIsporuke'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        ' INSERT … SELECT produces one row per Jezici row, with
                                        ' IDJezik set to that language's ID and the same default
                                        ' text for every language. With 3 languages this adds 3
                                        ' rows.
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'DatumIsporuke', 'Datum isporuke :' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If

                                    ' Same count-then-insert pattern for the next key. The check
                                    ' makes reruns of this method add nothing once the key exists.
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'BrojPonude'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'BrojPonude', 'PONUDA br. ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'DevizniRacun'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'DevizniRacun', 'Dev.rčn. : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'BrojRacuna'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'BrojRacuna', 'RAČUN br. ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'ZiroRacun'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'ZiroRacun', 'ž.r. ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    ' The *_TEXT keys follow the same pattern. Their default texts
                                    ' are stored verbatim, including trailing spaces.
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'OIB_TEXT'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'OIB_TEXT', 'OIB : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'SWIFT_TEXT'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'SWIFT_TEXT', 'SWIFT : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'IBAN_TEXT'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'IBAN_TEXT', 'IBAN : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'VALUTA_TEXT'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'VALUTA_TEXT', 'Valuta : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'TECAJ_TEXT'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        ' The default text keeps its inner padding exactly as
                                        ' written, since Vrijednost receives the literal
                                        ' unchanged.
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'TECAJ_TEXT', 'Tečaj   : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'KataloskiBroj'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'KataloskiBroj', 'Kat.br.' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    ' This key and the next one receive the same default text, but
                                    ' each is counted and seeded on its own.
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'PonudeIzradioTekst'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'PonudeIzradioTekst', 'Izradio :' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'FaktureIzradioTekst'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'FaktureIzradioTekst', 'Izradio :' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                    ' Last key in the series. A key added after it needs both its
                                    ' own count check and its insert, otherwise every rerun would
                                    ' duplicate that key's rows.
                                    dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Rijeci WHERE Sta = 'PozivNaBroj'),0)"
                                    rezultat = dbKomanda.ExecuteScalar()
                                    If CInt(rezultat) = 0 Then
                                        dbKomanda.CommandText = "INSERT INTO Rijeci (IDJezik, Sta, Vrijednost) SELECT ID, 'PozivNaBroj', 'Mod. i poz. na br. : ' FROM Jezici"
                                        dbKomanda.ExecuteNonQuery()
                                    End If
                                End If


                            Catch ex As Exception
                            End Try

                        End If

                    ' Every other table name lands here and leaves all flags unchanged.
                    Case Else
                        '"OstaleRijeci", "Zaokruzenja", "Kalkulacije", "Operateri", "Valute", "Cjenici", "Partneri", "MjestaIsporuke"
                        'nema promjena
                End Select

            Next


            'gdje nema, dodati tablice

            If ima_Opcije = False Then
                ' Opcije is created before the operater block because that block copies from it. A
                ' freshly created Opcije is empty, so those copies then insert nothing.
                dbKomanda.CommandText = "CREATE TABLE Opcije (IDTvrtka INTEGER PRIMARY KEY UNIQUE NOT NULL, OpcijeString TEXT NOT NULL)"
                dbKomanda.ExecuteNonQuery()
            End If
            If ima_OpcijeOperater = False Then
                ' OpcijeLokalno has no flag of its own; it is created whenever the operater flag
                ' is False. If this CREATE throws, the outer Catch ends the whole run.
                dbKomanda.CommandText = "CREATE TABLE OpcijeLokalno (ID INTEGER PRIMARY KEY AUTOINCREMENT, Opcije TEXT NOT NULL)"
                dbKomanda.ExecuteNonQuery()
                ' Copies at most one options string, taken from the Opcije row with IDTvrtka 0.
                ' Without such a row OpcijeLokalno stays empty.
                dbKomanda.CommandText = "INSERT INTO OpcijeLokalno (Opcije) SELECT OpcijeString FROM Opcije WHERE IDTvrtka = 0 LIMIT 1"
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "CREATE TABLE OpcijeOperater (ID INTEGER PRIMARY KEY AUTOINCREMENT, IDTvrtka INTEGER  NOT NULL, IDOperater INTEGER  NOT NULL, Opcije TEXT NOT NULL)"
                dbKomanda.ExecuteNonQuery()
                ' Every Opcije row is copied with IDOperater -1, giving one OpcijeOperater row per
                ' company. For example, Opcije rows for IDTvrtka 0 and 5 give two rows: (0, -1)
                ' and (5, -1).
                dbKomanda.CommandText = "INSERT INTO OpcijeOperater (IDTvrtka,IDOperater, Opcije) SELECT IDTvrtka, -1, OpcijeString FROM Opcije "
                dbKomanda.ExecuteNonQuery()
            End If

            If ima_Gdpr = False Then
                ' Created empty; nothing here seeds it.
                dbKomanda.CommandText = "CREATE TABLE GDPR (ID INTEGER PRIMARY KEY AUTOINCREMENT, IDTvrtke INTEGER  NOT NULL,Postavke TEXT NOT NULL, Datum DATETIME NOT NULL)"
                dbKomanda.ExecuteNonQuery()
            End If

            ' IznosiGrupe has no flag of its own. It is created and seeded together with
            ' IznosiBroj only when IznosiBroj was not listed.
            If Ima_IznosiBroj = False Then
                dbKomanda.CommandText = "CREATE TABLE IznosiBroj (IDJezik INTEGER NOT NULL , Broj INTEGER NOT NULL , Jedinicno TEXT NOT NULL , Tisuca TEXT NOT NULL , Milion TEXT NOT NULL , Milijarda TEXT NOT NULL )"
                dbKomanda.ExecuteNonQuery()
                ' IDJezik is UNIQUE here, so this table holds at most one row of group words per
                ' language.
                dbKomanda.CommandText = "CREATE TABLE IznosiGrupe (IDJezik INTEGER NOT NULL  UNIQUE , Sto TEXT NOT NULL , StoM TEXT NOT NULL , Tisuca TEXT NOT NULL , TisucaM TEXT NOT NULL , Milion TEXT NOT NULL , MilionM TEXT NOT NULL , Milijarda TEXT NOT NULL , MilijardaM TEXT NOT NULL )"
                dbKomanda.ExecuteNonQuery()

                ' Same guard as for Rijeci: with zero languages both new tables stay empty.
                dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM Jezici),0)"
                rezultat = dbKomanda.ExecuteScalar()
                If rezultat IsNot Nothing AndAlso Not rezultat.Equals(DBNull.Value) Then
                    Try
                        ' The statements up to the matching Catch sit in an inner Try whose Catch
                        ' discards the exception. A failure there silently skips the remaining
                        ' inserts, and the run continues with the Sucelje check.
                        If CInt(rezultat) > 0 Then
                            ' Both tables were created just above on this path, so these counts
                            ' are zero here. The checks only guard against inserting twice.
                            dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM IznosiGrupe),0)"
                            rezultat = dbKomanda.ExecuteScalar()
                            If CInt(rezultat) = 0 Then
                                ' Each of the five inserts selects languages by Naziv or GID. The
                                ' last one takes every row not matched by the four before it and
                                ' gives it the same words as this first one. For example, a row
                                ' with Naziv 'Bosanski' and GID -1 falls through to the last
                                ' insert.
                                dbKomanda.CommandText = "INSERT INTO IznosiGrupe (IDJezik, Sto, StoM, Tisuca,TisucaM, Milion,MilionM, Milijarda, MilijardaM) SELECT ID, 'sto', 'stotine', 'tisuća', 'tisuće', 'milijun', 'milijuna', 'milijarda', 'milijarde' FROM Jezici WHERE Naziv ='Hrvatski' OR GID =17"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiGrupe (IDJezik, Sto, StoM, Tisuca,TisucaM, Milion,MilionM, Milijarda, MilijardaM) SELECT ID, 'sto', 'stotine', 'hiljada', 'hiljade', 'milijun', 'milijuna', 'milijarda', 'milijarde' FROM Jezici WHERE Naziv ='Srpski' OR GID =68"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiGrupe (IDJezik, Sto, StoM, Tisuca,TisucaM, Milion,MilionM, Milijarda, MilijardaM) SELECT ID, 'sto', 'stotine', 'tisoč', 'tisoče', 'milijon', 'milijonov', 'milijard', 'milijard' FROM Jezici WHERE Naziv = 'Slovenski' OR GID =72"
                                dbKomanda.ExecuteNonQuery()
                                ' Either spelling of the English name, or GID 22, selects the
                                ' English words.
                                dbKomanda.CommandText = "INSERT INTO IznosiGrupe (IDJezik, Sto, StoM, Tisuca,TisucaM, Milion,MilionM, Milijarda, MilijardaM) SELECT ID, 'hundred', 'hundred', 'thousand', 'thousand', 'million', 'millions', 'billion', 'billions' FROM Jezici WHERE Naziv = 'Engleski' OR Naziv='English' OR GID =22"
                                dbKomanda.ExecuteNonQuery()
                                ' The filters must pick each language at most once because IDJezik
                                ' is UNIQUE. A row matched twice, such as Naziv 'Srpski' with GID
                                ' 17, makes the later insert throw. The inner Catch then skips the
                                ' rest, including all of IznosiBroj.
                                dbKomanda.CommandText = "INSERT INTO IznosiGrupe (IDJezik, Sto, StoM, Tisuca,TisucaM, Milion,MilionM, Milijarda, MilijardaM) SELECT ID, 'sto', 'stotine', 'tisuća', 'tisuće', 'milijun', 'milijuna', 'milijarda', 'milijarde' FROM Jezici WHERE Naziv NOT IN ('Hrvatski' ,'Srpski', 'Slovenski','Engleski','English') AND GID NOT IN (17, 22, 68, 72)"
                                dbKomanda.ExecuteNonQuery()
                            End If
                            ' Unlike IznosiGrupe, IznosiBroj receives the same words for every
                            ' language, with no filter on Jezici.
                            dbKomanda.CommandText = "SELECT IFNULL((SELECT COUNT(*) FROM IznosiBroj),0)"
                            rezultat = dbKomanda.ExecuteScalar()
                            If CInt(rezultat) = 0 Then

                                ' Each Broj value gets four forms: Jedinicno plus one per scale
                                ' column. Only 1 and 2 differ between columns ('jedan'/'jedna',
                                ' 'dva'/'dvije'); every other value repeats one word four times.
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 1, 'jedan', 'jedna', 'jedan', 'jedna' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 2, 'dva', 'dvije', 'dva', 'dvije' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 3, 'tri', 'tri', 'tri', 'tri' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 4, 'četiri', 'četiri', 'četiri', 'četiri' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 5, 'pet', 'pet', 'pet', 'pet' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 6, 'šest', 'šest', 'šest', 'šest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 7, 'sedam', 'sedam', 'sedam', 'sedam' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 8, 'osam', 'osam', 'osam', 'osam' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 9, 'devet', 'devet', 'devet', 'devet' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 10, 'deset', 'deset', 'deset', 'deset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 11, 'jedanaest', 'jedanaest', 'jedanaest', 'jedanaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 12, 'dvanaest', 'dvanaest', 'dvanaest', 'dvanaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 13, 'trinaest', 'trinaest', 'trinaest', 'trinaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 14, 'četrnaest', 'četrnaest', 'četrnaest', 'četrnaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 15, 'petnaest', 'petnaest', 'petnaest', 'petnaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 16, 'šesnaest', 'šesnaest', 'šesnaest', 'šesnaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 17, 'sedamnaest', 'sedamnaest', 'sedamnaest', 'sedamnaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 18, 'osamnaest', 'osamnaest', 'osamnaest', 'osamnaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 19, 'devetnaest', 'devetnaest', 'devetnaest', 'devetnaest' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                ' Rows exist only for 1 to 20, the tens 30 to 90 and the hundreds
                                ' 100 to 900. No other value has a row of its own; for example, 21
                                ' has entries only for 20 and 1.
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 20, 'dvadeset', 'dvadeset', 'dvadeset', 'dvadeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 30, 'trideset', 'trideset', 'trideset', 'trideset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 40, 'četrdeset', 'četrdeset', 'četrdeset', 'četrdeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 50, 'pedeset', 'pedeset', 'pedeset', 'pedeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 60, 'šezdeset', 'šezdeset', 'šezdeset', 'šezdeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 70, 'sedamdeset', 'sedamdeset', 'sedamdeset', 'sedamdeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 80, 'osamdeset', 'osamdeset', 'osamdeset', 'osamdeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 90, 'devedeset', 'devedeset', 'devedeset', 'devedeset' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                ' The full series is 20 + 7 + 9 = 36 values, so with N languages
                                ' these inserts add 36 × N rows; with 2 languages that is 72.
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 100, 'sto', 'sto', 'sto', 'sto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 200, 'dvjesto', 'dvjesto', 'dvjesto', 'dvjesto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 300, 'tristo', 'tristo', 'tristo', 'tristo' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 400, 'četristo', 'četristo', 'četristo', 'četristo' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 500, 'petsto', 'petsto', 'petsto', 'petsto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 600, 'šesto', 'šesto', 'šesto', 'šesto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 700, 'sedamsto', 'sedamsto', 'sedamsto', 'sedamsto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 800, 'osamsto', 'osamsto', 'osamsto', 'osamsto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                                dbKomanda.CommandText = "INSERT INTO IznosiBroj (IDJezik, Broj, Jedinicno, Tisuca, Milion, Milijarda) SELECT ID, 900, 'devetsto', 'devetsto', 'devetsto', 'devetsto' FROM Jezici"
                                dbKomanda.ExecuteNonQuery()
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If

            End If

            ' IDJezik is the primary key, so this table can hold at most one row per language.
            If ima_Sucelje = False Then
                dbKomanda.CommandText = "CREATE  TABLE Sucelje (IDJezik INTEGER PRIMARY KEY  NOT NULL , Sta TEXT NOT NULL , Vrijednost TEXT NOT NULL )"
                dbKomanda.ExecuteNonQuery()

            End If
            ' All four template tables share one definition and are created together when none of
            ' them was listed. A database holding only some of them skips this block entirely.
            If ima_Predlošci = False Then
                ' Osnovni defaults to 0 for rows that do not set it.
                dbKomanda.CommandText = "CREATE TABLE [PredlozakFaktura] ([ID] INTEGER PRIMARY KEY AUTOINCREMENT,[IDFirma] INTEGER NOT NULL, [Naziv] TEXT NOT NULL, [Opcije] TEXT NOT NULL,[Osnovni] INTEGER NOT NULL  DEFAULT 0)"
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "CREATE TABLE [PredlozakOtpremnica] ([ID] INTEGER PRIMARY KEY AUTOINCREMENT,[IDFirma] INTEGER NOT NULL, [Naziv] TEXT NOT NULL, [Opcije] TEXT NOT NULL,[Osnovni] INTEGER NOT NULL  DEFAULT 0)"
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "CREATE TABLE [PredlozakPonuda] ([ID] INTEGER PRIMARY KEY AUTOINCREMENT,[IDFirma] INTEGER NOT NULL, [Naziv] TEXT NOT NULL, [Opcije] TEXT NOT NULL,[Osnovni] INTEGER NOT NULL  DEFAULT 0)"
                dbKomanda.ExecuteNonQuery()
                dbKomanda.CommandText = "CREATE TABLE [PredlozakNarudzbenica] ([ID] INTEGER PRIMARY KEY AUTOINCREMENT,[IDFirma] INTEGER NOT NULL, [Naziv] TEXT NOT NULL, [Opcije] TEXT NOT NULL,[Osnovni] INTEGER NOT NULL  DEFAULT 0)"
                dbKomanda.ExecuteNonQuery()
            End If
        Catch ex As Exception
            If res.Length > 0 Then
                res &= vbNewLine
            End If
            ' The first exception reaching this Catch ends every remaining step, and its message
            ' becomes the result. Statements executed before it are not undone by this method.
            res &= ex.Message
        End Try
        ' Returns "" on success, which callers can test with a length or empty check.
        Return res
    End Function

End Class
