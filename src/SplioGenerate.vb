' Exports loyalty-card contacts, stores, products, orders and order lines from the database into
' semicolon-separated UTF-8 CSV files in a temp folder, optionally uploads them by FTP, then
' downloads an opt-out report and flags those contacts. StartGeneration calls each exporter in
' turn, passing a file path and a ByRef string that the exporter fills with its status; that text
' is appended to the overall result with a timestamp. A failing step makes the overall return
' False but does not stop later steps. All exporters read settings and headers from gConfig and
' open their own data context from gCxString. Orders closes the web store's tills before
' exporting, and OrderItems, which also keeps only closed tills, runs after it in StartGeneration.
Imports System.Data.Linq
Imports System.IO

Public Class SplioGenerate

    ''' <summary>
    ''' Result of LoadExtendedInfo: Result holds error text and stays empty on success, Data maps
    ''' the first field of each line to the rest of that line, and EmptyLine holds as many
    ''' semicolons as the first stored value.
    ''' </summary>
    Private Class ExtInfoResult
        Public Result As String = ""
        Public Data As New Dictionary(Of String, String)
        Public EmptyLine As String = ""
    End Class

    Private Const WITH_EXT_INFO As Boolean = False

    Public Shared Function StartGeneration(ByRef result As String) As Boolean

        Dim q As String = ""
        Dim bGlobRet As Boolean = True
        Dim fileName As String
        Dim lstFiles As New List(Of String)

        ' The caller's text is replaced, not appended to.
        result = String.Format("{0}: Début génération.{1}{2}", Date.Now, vbCrLf, vbCrLf)
        ' One shared temp folder holds every export file and the downloaded opt-out report.
        Dim d As String = Path.Combine(Path.GetTempPath, "SplioData")
        If (Directory.Exists(d) = False) Then
            Directory.CreateDirectory(d)
        End If

        ' Names carry the current minute, so a second run within the same minute overwrites the
        ' earlier file, because the writers do not append.
        fileName = Path.Combine(d, GetFileName("contacts"))
        Dim iDays As Integer = 0
        ' With GenerateAllFidel the 5000-day window (about 13.7 years) on dateModif acts as a full
        ' export; otherwise only recently modified cards are written.
        If (gConfig.GenerateAllFidel) Then
            iDays = 5000
        Else
            iDays = gConfig.DaysToGenerate
        End If
        ' q is reused by every step, and each exporter writes its own status into it before it is
        ' copied into result.
        If (Contacts(fileName, iDays, q)) Then
            lstFiles.Add(fileName)
        Else
            bGlobRet = False
        End If
        result = result & String.Format("{0}: contacts résultat génération: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        fileName = Path.Combine(d, GetFileName("stores"))
        If (Stores(fileName, q)) Then
            lstFiles.Add(fileName)
        Else
            bGlobRet = False
        End If
        result = result & String.Format("{0}: stores résultat génération: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        fileName = Path.Combine(d, GetFileName("products"))
        If (Products(fileName, q)) Then
            lstFiles.Add(fileName)
        Else
            bGlobRet = False
        End If
        result = result & String.Format("{0}: products résultat génération: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        fileName = Path.Combine(d, GetFileName("orders"))
        ' Orders and order lines always use DaysToGenerate, even when GenerateAllFidel widens the
        ' contacts window.
        If (Orders(fileName, gConfig.DaysToGenerate, q)) Then
            lstFiles.Add(fileName)
        Else
            bGlobRet = False
        End If
        result = result & String.Format("{0}: orders résultat génération: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        fileName = Path.Combine(d, GetFileName("ordersitems"))
        If (OrderItems(fileName, gConfig.DaysToGenerate, q)) Then
            lstFiles.Add(fileName)
        Else
            bGlobRet = False
        End If
        result = result & String.Format("{0}: ordersitems résultat génération: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        If (gConfig.FTPDoTransfer) Then
            ' Only files whose export succeeded are in the list, so the upload is skipped when
            ' every export failed.
            If (lstFiles.Count <> 0) Then
                If (SplioFTP.Upload(lstFiles, q) = False) Then
                    bGlobRet = False
                End If
                result = result & String.Format("{0}: Transfer: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)
            End If
        End If

        ' The opt-out import runs even when the transfer is disabled or earlier steps failed.
        fileName = Path.Combine(d, "optout.csv")
        If (ReadOptOut(fileName, q) = False) Then
            bGlobRet = False
        End If
        result = result & String.Format("{0}: OptOut résultat intégration: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        Return bGlobRet

    End Function

    Public Shared Function StartContactGeneration(ByRef result As String) As Boolean

        Dim q As String = ""
        Dim bGlobRet As Boolean = True
        Dim fileName As String
        Dim lstFiles As New List(Of String)

        result = String.Format("{0}: Début génération.{1}{2}", Date.Now, vbCrLf, vbCrLf)
        Dim d As String = Path.Combine(Path.GetTempPath, "SplioData")
        If (Directory.Exists(d) = False) Then
            Directory.CreateDirectory(d)
        End If

        fileName = Path.Combine(d, GetFileName("contacts"))
        ' One day means cards modified since midnight of the previous day, for example any time
        ' yesterday or today.
        If (Contacts(fileName, 1, q)) Then
            lstFiles.Add(fileName)
        Else
            bGlobRet = False
        End If
        result = result & String.Format("{0}: contacts résultat génération: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)

        ' Unlike StartGeneration, this entry point does not read the opt-out report.
        If (gConfig.FTPDoTransfer) Then
            If (lstFiles.Count <> 0) Then
                If (SplioFTP.Upload(lstFiles, q) = False) Then
                    bGlobRet = False
                End If
                result = result & String.Format("{0}: Transfer: {1}{2}{3}", Date.Now, vbCrLf, q, vbCrLf)
            End If
        End If


        Return bGlobRet

    End Function

    Private Shared Function Contacts(fileName As String, days As Integer, ByRef result As String) As Boolean

        Dim r As ExtInfoResult = New ExtInfoResult
        ' These header lookups run before the Try, so a missing Contacts header entry raises out
        ' of this method instead of returning False.
        Dim iHeadersCount As Integer = gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).FileHeader.Split(";").Count
        Dim iSyvozaCount As Integer = gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).SyvozaFields.Split(";").Count
        Dim iExtraCount As Integer = 0
        Dim useAllowed As Boolean = False

        ' iExtraCount is always 0 here, so the configured header must have exactly as many columns
        ' as the Syvoza field list; otherwise nothing is written.
        If (iHeadersCount <> (iSyvozaCount + iExtraCount)) Then
            result = result & "Erreur dans le nombre de colonnes de données de contacts reçues:" & vbCrLf
            result = result & String.Format("{0} colonnes de sorties configurées. {1} colonnes Syvoza. {2} reçues.", iHeadersCount, iSyvozaCount, iExtraCount) & vbCrLf
            Return False
        End If

        Try
            Using ctx As New dcSplioDataContext(gCxString)
                ctx.CommandTimeout = 600
                ' The query is deferred: the loop runs it once, and cartes.Count at the end sends
                ' a separate count query.
                Dim cartes = From f In ctx.CarteFidels Where f.dateModif >= Date.Now.Date.AddDays(-days) Select f

                ' Maps intitule codes 0 to 4 to a title; a code without an entry throws, and the
                ' Catch turns that into a False result for the whole export.
                Dim titre As New Dictionary(Of Int16, String)
                '"As Is", "Mr", "Mme", "Mlle", "Société"
                titre.Add(0, "")
                titre.Add(1, "Mr")
                titre.Add(2, "Mme")
                titre.Add(3, "Mlle")
                titre.Add(4, "Société")

                ' False overwrites any existing file; Encoding.UTF8 also writes a byte-order mark.
                Using sw As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    sw.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Contacts).FileHeader)
                    For Each c In cartes
                        Dim moisNaiss, anneeNaiss As Integer
                        ' moisNaiss packs month and two-digit year as month * 100 + year, for
                        ' example 1287 gives month 12 and year 87; with no value both columns are
                        ' 0.
                        If (c.moisNaiss.HasValue) Then
                            moisNaiss = c.moisNaiss.Value \ 100
                            anneeNaiss = c.moisNaiss.Value Mod 100
                        Else
                            moisNaiss = 0
                            anneeNaiss = 0
                        End If

                        ' Only CRLF pairs are replaced, so multi-line observations stay on one CSV
                        ' row.
                        Dim obs As String = If(c.observations Is Nothing, "", c.observations.Replace(vbCrLf, " - "))
                        ' The opt-in column is "-0" for mail opt-outs and "+0" otherwise; the raw
                        ' isMailOptOut flag is also written near the end.
                        Dim optin As String = If(c.isMailOptOut, "-0", "+0")

                        ' 28 fields: text fields are quoted, and the two dates are written as
                        ' yyyy-MM-dd.
                        Dim l = String.Format("{0};{1};{2};""{3}"";""{4}"";{5};{6:yyyy-MM-dd};{7};{8:yyyy-MM-dd};" &
                                              "{9};{10};{11};""{12}"";""{13}"";""{14}"";""{15}"";""{16}"";" &
                                              "{17};{18};{19};""{20}"";" &
                                              "{21};{22};{23};{24};{25};{26};{27}",
                                              c.email, c.id, c.numInterne, c.prenom, c.nom, c.mobileNorm, c.dateCreation, optin, c.dateModif,
                                              titre(c.intitule), c.idMag, c.telNorm, c.adr, c.adr2, c.cp, c.ville, c.pays,
                                              moisNaiss, anneeNaiss, c.anneeNaiss, obs,
                                              c.nbrPassages, c.nbrArticles, c.totMontant, c.isWrongMobile, c.isOptOut, c.isMailOptOut, c.provenance)

                        Dim hasExtInfo As Boolean = False
                        sw.WriteLine(l)
                    Next
                End Using
                result = result & String.Format("{0} lignes{1}", cartes.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = result & ex.Message & vbCrLf
            Return False
        End Try

    End Function

    Private Shared Function Stores(fileName As String, ByRef result As String) As Boolean

        Try
            Using ctx As New dcSplioDataContext(gCxString)
                ' Only FournMag rows with type 2 are exported; the third column is True or False
                ' depending on whether the id equals the configured web store id.
                Dim l = From x In ctx.FournMag Where x.type = 2 Select String.Format("{0};""{1}"";{2}", x.id, x.raison_sociale, x.id = gConfig.idMagWeb)

                Using sw As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    sw.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Stores).FileHeader)
                    For Each s In l
                        sw.WriteLine(s)
                    Next
                End Using
                ' l.Count runs the query a second time; the status overwrites result instead of
                ' appending to it.
                result = String.Format("{0} lignes{1}", l.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = ex.Message & vbCrLf
            Return False
        End Try

    End Function

    Private Shared Function Orders(fileName As String, days As Integer, ByRef result As String) As Boolean

        result = ""
        Try
            Using ctx As New dcSplioDataContext(gCxString)
                ' 600 seconds, for the long joins below.
                ctx.CommandTimeout = 600
                'Il s'agit ici de couper les caisses internet dant Date.Date à J - 1. 
                'Ex, si on est le 05/03/2015, Demain (06/03), les tickets des caisses du 05/03 seront coupés.
                'Car si la caisse pour le 05/03 est toujours ouverte, alors elle ne sera plus modifiée. 
                'On peut donc la clôturer.
                Dim caissesAClose = From c In ctx.Caisse Where c.idMag = gConfig.idMagWeb And c.closed = False And c.date <= Date.Now.AddDays(-1)
                ' Open web-store tills dated at least one day before the current date and time are
                ' closed and saved first, so their tickets pass the closed = True filter here and
                ' in OrderItems.
                Dim total As Integer = caissesAClose.Count
                ' When nothing needs closing, no SubmitChanges is sent and no message is added.
                If (total <> 0) Then
                    For Each c In caissesAClose
                        c.closed = True
                    Next
                    ctx.SubmitChanges()
                    result = String.Format("{0} caisses internet ont été clôturées{1}", total, vbCrLf)
                End If

                ' Keeps tickets from closed tills dated since midnight days ago, with bit 2 of
                ' optionTicket clear and a non-zero loyalty card id; the seller is written as
                ' surname then first name.
                Dim o = From t In ctx.Ticket Join c In ctx.Caisse On t.idCaisse Equals c.id Where _
                        (c.date >= Date.Now.Date.AddDays(-days)) _
                        And c.closed = True _
                        And (t.optionTicket And 2) = 0 _
                        And t.idFidel <> 0 _
                        Select New With {
                            .id = t.id, .idFidel = t.idFidel, .idMag = c.idMag, .date = c.date,
                            .heure = t.heure, .montant = t.montant, .Vendeur = String.Format("{0} {1}", t.Vendeur.nom, t.Vendeur.prenom)}
                ' idArtSpeciaux is a semicolon list of article ids; a non-numeric entry throws in
                ' CLng and fails the whole export, and an empty setting leaves the list empty so
                ' pv stays 0.
                Dim articlesSpec As New List(Of Long)
                If (String.IsNullOrEmpty(gConfig.idArtSpeciaux) = False) Then
                    Dim lstSpec As List(Of String) = gConfig.idArtSpeciaux.Split(";").ToList
                    articlesSpec = lstSpec.ConvertAll(Function(s) CLng(s))
                End If
                ' oli covers every ticket line, and the per-ticket filter below sends one query
                ' for each exported ticket.
                Dim oli = From l In ctx.TicketLigne _
                        Select New With {.idTicket = l.idTicket, .idArticle = l.idArticle, .remise = l.remise, .TVA = l.TVA, .pVente = l.pVente}

                Using sw As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    sw.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Orders).FileHeader)
                    For Each t In o
                        ' pv sums the sale prices of special articles, rem sums the discounts, and
                        ' htot sums the tax included in each price: 120 at 20 percent gives 120 *
                        ' 0.2 / 1.2 = 20.
                        Dim pv As Decimal = 0
                        Dim [rem] As Decimal = 0
                        Dim htot As Decimal = 0
                        Dim lignes = From l In oli Where l.idTicket = t.id
                        For Each l In lignes
                            If (l.remise.HasValue) Then
                                [rem] += l.remise.Value
                            End If
                            htot += l.pVente * l.TVA / 100 / (1 + l.TVA / 100)
                            If (articlesSpec.Contains(l.idArticle)) Then
                                pv += l.pVente
                            End If
                        Next
                        ' htot uses N2, so it has two decimals and the current culture's
                        ' separators, while the other amounts are written unformatted.
                        sw.WriteLine(String.Format("{0};{1};{2};{3:yyyy-MM-dd};{4:HHmm};{5};{6};{7:N2};{8};""{9}""",
                                                   t.id, t.idFidel, t.idMag, t.date, t.heure, pv, [rem], htot, t.montant, t.Vendeur))
                    Next
                End Using
                ' o.Count sends another query, after the till closing was already saved.
                result = result & String.Format("{0} lignes{1}", o.Count, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = result & ex.Message & vbCrLf
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports every article with its label and price.
    ''' </summary>
    Private Shared Function Products(fileName As String, ByRef result As String) As Boolean

        Try
            Using ctx As New dcSplioDataContext(gCxString)
                Dim l = From a In ctx.Article Select String.Format("{0};""{1}"";{2}", a.id, a.libelle, a.pVente)

                ' Rows are counted while writing, so the status matches the file without a second
                ' query.
                Dim written As Integer = 0
                Using sw As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    sw.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.Products).FileHeader)
                    For Each s In l
                        sw.WriteLine(s)
                        written += 1
                    Next
                End Using
                result = String.Format("{0} lignes{1}", written, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = ex.Message & vbCrLf
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports the lines of the tickets that Orders exports.
    ''' </summary>
    Private Shared Function OrderItems(fileName As String, days As Integer, ByRef result As String) As Boolean

        Try
            Using ctx As New dcSplioDataContext(gCxString)
                ctx.CommandTimeout = 600
                ' Uses the same till, option and loyalty-card filters as the Orders ticket query,
                ' so these lines belong to the exported orders; a null remise becomes an empty
                ' field.
                Dim li = From l In ctx.TicketLigne Join t In ctx.Ticket On l.idTicket Equals t.id Join c In ctx.Caisse On t.idCaisse Equals c.id Where _
                        (c.date >= Date.Now.Date.AddDays(-days)) _
                        And c.closed = True _
                        And (t.optionTicket And 2) = 0 _
                        And t.idFidel <> 0 _
                        Select String.Format("{0};{1};{2};{3};{4}", l.idTicket, l.idArticle, l.pVente, l.remise, l.TVA)

                Dim written As Integer = 0
                Using sw As New StreamWriter(fileName, False, System.Text.Encoding.UTF8)
                    sw.WriteLine(gConfig.headers.First(Function(x) x.OutputType = OutputFileType.OrderItems).FileHeader)
                    For Each s In li
                        sw.WriteLine(s)
                        written += 1
                    Next
                End Using
                result = String.Format("{0} lignes{1}", written, vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            result = ex.Message & vbCrLf
            Return False
        End Try

    End Function

    Private Shared Function GetFileName(scope As String) As String
        ' Builds a name from the scope, the date as yyyyMMdd and the time as HHmm.
        Return String.Format("privirio_{0}_syvoza_{1:yyyyMMdd}_{2:HHmm}.csv", scope, Date.Now, Date.Now)
    End Function

    Private Shared Function LoadExtendedInfo(fileName As String, extInfoFile As String) As ExtInfoResult

        Dim res As New ExtInfoResult

        ' Removes any local copy first, so a failed download cannot leave an earlier file to be
        ' read.
        If (File.Exists(extInfoFile)) Then
            File.Delete(extInfoFile)
        End If
        Dim r As String = ""
        ' On a download failure, Result carries the FTP message and Data stays empty.
        If (PrestaShopFTP.Download(fileName, extInfoFile, r) = False) Then
            res.Result = String.Format("Error downloading extended info file {0}: {1}{2}{3}", fileName, vbCrLf, r, vbCrLf)
            Return res
        End If

        Try
            If (File.Exists(extInfoFile)) Then
                Using sr As New StreamReader(extInfoFile)
                    'Skip first line
                    sr.ReadLine()
                    ' After the header, each line's key is the text before its first semicolon
                    ' with quotes removed; a duplicate key keeps its first occurrence.
                    While sr.Peek >= 0
                        Dim l As String = sr.ReadLine()
                        ' A line without a semicolon gives -1, so Substring throws; the Catch
                        ' records the error and keeps the entries read so far.
                        Dim iPosSep As Integer = l.IndexOf(";")
                        Dim key As String = l.Substring(0, iPosSep).Replace("""", "")
                        If (res.Data.ContainsKey(key) = False) Then
                            res.Data.Add(key, l.Substring(iPosSep + 1))
                        End If
                    End While
                End Using
            End If

            ' First throws when no data line was read, so a file with only a header, or no file at
            ' all, ends as an error. For a first value "a;b;c", Split gives 3 parts, so EmptyLine
            ' is ";;".
            Dim firstKey As String = res.Data.First.Value
            Dim count As Int32 = firstKey.Split(";").Length - 1
            res.EmptyLine = New String(";"c, count)

        Catch ex As Exception
            res.Result = String.Format("Error processing extended info file {0}: {1}{2}{3}", fileName, vbCrLf, ex.Message, vbCrLf)
        End Try

        Return res
    End Function

    'Mise à jour des contacts ayant fait un optout syr Splio
    Private Shared Function ReadOptOut(filename As String, ByRef result As String) As Boolean

        result = ""
        Dim bRet As Boolean

        ' The remote report is named with today's date as yyyy-MM-dd inside the configured opt-out
        ' folder.
        Dim file As String = String.Format("{0}/report_privirio_{1:yyyy-MM-dd}.csv", gConfig.SplioFTPOptOutDir, Date.Now)
        ' When the download fails, result holds the download message and the database is not
        ' touched.
        If (SplioFTP.Download(file, filename, result)) Then
            bRet = True
            Using ctx As New dcSplioDataContext(gCxString)
                ' Errors opening the reader or the context are not caught here, so they reach the
                ' caller.
                Using sr As New StreamReader(filename)
                    'Skip first line
                    'id;numInterne;prenom;nom;courriel;telephone_norm;created_at;imported_at;updated_at;magasin_id;telephone_fixe_norm;address;address2;zipcode;city;country;mois_anniversaire;annee_anniversaire;angle_anniversaire;information_complementaire;passages_en_magasin;montant_total;premier_passage_at;dernier_passage_at;origin;commentaire_divalto;telephone_failed;newsletter_optout;sms_optout
                    sr.ReadLine()
                    While sr.Peek >= 0
                        Try
                            Dim l As String = sr.ReadLine()
                            Dim f() As String = l.Split(";")
                            ' Only the first column, the card id with quotes removed, is used; a
                            ' bad line is reported and makes the result False, but the remaining
                            ' lines are still processed.
                            Dim id As Integer = CInt(f(0).Replace("""", ""))

                            ' The {0} placeholder is sent as a command parameter, and setting
                            ' isMailOptOut makes the next contacts export write "-0" for this
                            ' card; repeating the update changes nothing.
                            ctx.ExecuteCommand("UPDATE CarteFidel SET isMailOptOut = 1 WHERE id = {0}", id)
                        Catch ex As Exception
                            result = result & "Erreur lecture OptOut: " & ex.Message & vbCrLf
                            bRet = False
                        End Try
                    End While
                End Using
            End Using
        Else
            bRet = False
        End If
        Return bRet

    End Function
End Class
