' Runs OCR on an image file with the IproPlus engine and stores each recognized paragraph as a
' hotspot row in the catalog database. ProcessDocument loads the file, then handles each page in
' turn. It recognizes the page, converts the results to a temporary XML file in the application
' folder, and scales each paragraph's box from the recognized page size onto a canvas based on 445
' by 576. The box and text then go to UpdateSpots, which finds or creates the page's CatalogPages
' row and inserts the text in chunks of at most 2000 characters. After each page, UpdateJob writes
' progress to the Jobs table.
Imports System.IO
Imports IproPlus
Imports System.Xml
Imports LiveDBLayer
Imports System.Configuration

Public Class OmniPage
    ''' <summary>
    ''' Returns True once every page is processed, or False after logging the first exception.
    ''' Hotspots already inserted for earlier pages stay in the database.
    ''' </summary>
    Friend Shared Function ProcessDocument(ByVal GUID As String, ByVal FileName As String, ByVal CatalogID As String, ByVal PageNo As Integer) As Boolean
        Dim objEngine As New IproPlus.Engine
        Dim Doc As Document
        Dim i As Integer
        Dim objXML As XmlDocument
        Dim objNode As XmlNode
        Dim objTextNodes As XmlNodeList
        Dim intX As Integer
        Dim intY As Integer
        Dim intRight As Integer
        Dim intBottom As Integer
        Dim intWidth As Integer
        Dim intHeight As Integer
        Dim strText As String
        Dim intTotalPages As Integer
        ' One GUID-named file per call; every page reuses it, and it is deleted after each page so
        ' the next conversion starts fresh.
        Dim strXMLFile As String = System.Guid.NewGuid.ToString & ".xml"
        Dim dtmElapsed As DateTime
        Dim intCanvasX As Integer
        Dim intCanvasY As Integer
        Dim intOffsetX As Integer
        Dim intOffsetY As Integer
        Dim intResizedWidth As Integer
        Dim intResizedHeight As Integer
        Dim intCanvasWidth As Integer
        Dim intCanvasHeight As Integer

        Dim objInfo As ImageManipulation.ImageInfo

        ' i is incremented at the top of the loop, so the first page is numbered PageNo; with
        ' PageNo 3, pages are stored as 3, 4, 5 and so on.
        i = PageNo - 1

        Try
            dtmElapsed = Now()
            objEngine.Init()
            Doc = objEngine.Documents.Add()
            Call LogEntry("Init - " & (Now() - dtmElapsed).ToString(), LogLevel.LowLevelLog)

            dtmElapsed = Now()
            Doc.LoadImage(FileName)
            Call LogEntry("Load File - " & (Now() - dtmElapsed).ToString(), LogLevel.LowLevelLog)

            Call LogEntry(FileName, LogLevel.LowLevelLog)

            intTotalPages = Doc.Pages.Count

            For Each objPage As IproPlus.Page In Doc.Pages
                i += 1
                intOffsetX = 0
                intOffsetY = 0
                dtmElapsed = Now()

                objPage.Recognize()
                ' The XML converter's output is read below through its theoreticalPage element and
                ' its para elements with l, t, r and b attributes.
                objPage.ConvertResults(AppPath() & strXMLFile, objEngine.Converters.Item("Converters.Text.xml"))
                objXML = New XmlDocument
                objXML.Load(AppPath() & strXMLFile)

                Call LogEntry(FileName, LogLevel.LowLevelLog)

                ' The size is measured from the whole file, which is the same on every pass, so
                ' each page gets the same canvas.
                objInfo = ImageManipulation.ImageSize(FileName)

                Call LogEntry("objInfo.Width = " & objInfo.Width, LogLevel.LowLevelLog)
                Call LogEntry("objInfo.Height = " & objInfo.Height, LogLevel.LowLevelLog)

                ' If the image size is unknown, the full 445 by 576 area is used as the canvas;
                ' otherwise the image is fitted into that area and the fitted size lands in
                ' intCanvasX and intCanvasY.
                If objInfo.Height = 0 Or objInfo.Width = 0 Then
                    intCanvasX = 445
                    intCanvasY = 576
                Else
                    ImageManipulation.ProportionallyResize(objInfo.Width, objInfo.Height, 445, 576, intCanvasX, intCanvasY)
                    Call LogEntry("objInfo.Width = " & objInfo.Width, LogLevel.LowLevelLog)
                    Call LogEntry("objInfo.Height = " & objInfo.Height, LogLevel.LowLevelLog)
                    Call LogEntry("intSourceX = " & intCanvasX, LogLevel.LowLevelLog)
                    Call LogEntry("intSourceY = " & intCanvasY, LogLevel.LowLevelLog)
                End If

                ' The first theoreticalPage element gives the recognized page size that the
                ' paragraph coordinates are measured in; the attribute strings convert implicitly
                ' to Integer.
                objNode = objXML.GetElementsByTagName("theoreticalPage").Item(0)
                intWidth = objNode.Attributes.ItemOf("width").Value
                intHeight = objNode.Attributes.ItemOf("height").Value

                objTextNodes = objXML.GetElementsByTagName("para")

                ImageManipulation.ProportionallyResize(intWidth, intHeight, intCanvasX, intCanvasY, intResizedWidth, intResizedHeight, True)

                ' A page that comes out narrower or shorter than 445 by 576 gets the full canvas
                ' dimension, so the offsets below can centre it.
                If intResizedWidth < 445 Then
                    intCanvasWidth = 445
                End If

                If intResizedHeight < 576 Then
                    intCanvasHeight = 576
                End If

                Call LogEntry("intMaxX = " & intWidth, LogLevel.LowLevelLog)
                Call LogEntry("intMaxY = " & intHeight, LogLevel.LowLevelLog)
                Call LogEntry("intWidth = " & intResizedWidth, LogLevel.LowLevelLog)
                Call LogEntry("intHeight = " & intResizedHeight, LogLevel.LowLevelLog)
                Call LogEntry("intCanvasWidth = " & intCanvasWidth, LogLevel.LowLevelLog)
                Call LogEntry("intCanvasHeight = " & intCanvasHeight, LogLevel.LowLevelLog)

                ' Centres the page on the canvas. A resized height of 499 on a 576 canvas gives 77
                ' / 2 = 38.5, which the Integer assignment rounds to even, giving 38.
                If intResizedHeight < intCanvasHeight Then
                    intOffsetY = ((intCanvasHeight - intResizedHeight) / 2)
                Else
                    intOffsetY = 0
                End If

                If intResizedWidth < intCanvasWidth Then
                    intOffsetX = ((intCanvasWidth - intResizedWidth) / 2)
                Else
                    intOffsetX = 0
                End If

                Call LogEntry("intOffsetX = " & intOffsetX, LogLevel.LowLevelLog)
                Call LogEntry("intOffsetY = " & intOffsetY, LogLevel.LowLevelLog)

                ' objNode is reused as the loop variable. Each para's grandchild nodes are
                ' concatenated with newlines turned into spaces; no separator is added between
                ' nodes.
                For Each objNode In objTextNodes
                    strText = ""

                    For Each objChildNode As XmlNode In objNode.ChildNodes()
                        For Each objWordNode As XmlNode In objChildNode.ChildNodes
                            strText = strText & objWordNode.InnerText.Replace(vbNewLine, " ")
                        Next
                    Next

                    ' Each coordinate is scaled by resized/recognized size, floored by Int, then
                    ' shifted by the offset. For example, l 1000 on a 2000-wide page resized to
                    ' 400 with offset 22 gives 200 + 22 = 222.
                    intX = Int(CDbl(objNode.Attributes.ItemOf("l").Value) / intWidth * intResizedWidth) + intOffsetX
                    intY = Int(CDbl(objNode.Attributes.ItemOf("t").Value) / intHeight * intResizedHeight) + intOffsetY
                    intRight = Int(CDbl(objNode.Attributes.ItemOf("r").Value) / intWidth * intResizedWidth) + intOffsetX
                    intBottom = Int(CDbl(objNode.Attributes.ItemOf("b").Value) / intHeight * intResizedHeight) + intOffsetY

                    ' CatalogID converts implicitly to Integer at this call, so a non-numeric ID
                    ' throws here and ends ProcessDocument with False.
                    Call UpdateSpots(CatalogID, i, intX, intY, intRight, intBottom, strText)
                Next

                objXML = Nothing

                File.Delete(AppPath() & strXMLFile)

                Call LogEntry("Page " & i & " - " & (Now() - dtmElapsed).ToString(), LogLevel.LowLevelLog)

                ' Progress uses the second half of the range. With four pages, the first gives 5
                ' of 8 (62.5%) and the fourth gives 100, whatever PageNo is. CurrentPage receives
                ' the page count.
                UpdateJob(GUID, intTotalPages, i - PageNo + 1 + intTotalPages, intTotalPages * 2)
            Next
        Catch ex As Exception
            ' Returning False makes Main mark the job as Error.
            Call LogEntry(ex.Message, LogLevel.LowLevelLog)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' On Error sends any runtime error to Errorhandler, which logs it and disposes the connection.
    ''' The error does not reach ProcessDocument, so its page loop continues.
    ''' </summary>
    Private Shared Sub UpdateSpots(ByVal CatalogID As Integer, ByVal PageNo As Integer, ByVal l As Integer, ByVal t As Integer, ByVal r As Integer, ByVal b As Integer, ByVal Text As String)
        On Error GoTo Errorhandler
        Dim objDBLayer As DBLayer
        Dim strSQL As String
        Dim lngPageID As Integer
        Dim rsArchive As DataSet = New DataSet
        Dim i As Integer
        Dim intStart As Integer
        Dim intLength As Integer
        Dim intMaxLoop As Integer

        ' The stored text never contains ampersands, single quotes or double quotes.
        Text = Text.Replace("&", "")
        Text = Text.Replace("'", "")
        Text = Text.Replace("""", "")

        objDBLayer = New DBLayer
        ' This connection is configured from the AM* application settings, whereas the UpdateJob
        ' methods use a DBLayer with no settings applied.
        objDBLayer.CatalogName = ConfigurationManager.AppSettings.Item("AMCatalog")
        objDBLayer.DataSource = ConfigurationManager.AppSettings.Item("AMDataSource")
        objDBLayer.UserName = ConfigurationManager.AppSettings.Item("AMUsername")
        objDBLayer.Password = ConfigurationManager.AppSettings.Item("AMPassword")

        strSQL = "SELECT [ID] FROM CatalogPages WHERE Catalog_OID = " & CatalogID.ToString & " AND PageNo = " & PageNo.ToString

        If objDBLayer.CreateDataSet(strSQL, rsArchive) = False Then
            Call LogEntry("Unable to Create Dataset " & strSQL & " - " & objDBLayer.ADOErrors, LogLevel.LowLevelLog)
        End If

        ' With no page row yet, the row is inserted and then queried again to obtain its generated
        ' ID.
        If rsArchive.Tables(0).Rows.Count = 0 Then
            strSQL = "INSERT INTO CatalogPages (Catalog_OID, PageNo) VALUES(" & CatalogID.ToString & "," & PageNo.ToString & ")"

            If objDBLayer.ExecuteQuery(strSQL) = False Then
                Call LogEntry("Unable to Execute Query " & strSQL & " - " & objDBLayer.ADOErrors, LogLevel.LowLevelLog)
            End If

            strSQL = "SELECT [ID] FROM CatalogPages WHERE Catalog_OID = " & CatalogID.ToString & " AND PageNo = " & PageNo.ToString

            If objDBLayer.CreateDataSet(strSQL, rsArchive) = False Then
                Call LogEntry("Unable to Create Dataset " & strSQL & " - " & objDBLayer.ADOErrors, LogLevel.LowLevelLog)
            End If
        End If

        ' If several rows match the catalog and page, the first row's ID is used.
        lngPageID = rsArchive.Tables(0).Rows(0).Item("ID")

        ' Integer division gives the index of the last chunk. 4500 characters make chunks 0-1999,
        ' 2000-3999 and 4000-4499. Exactly 4000 characters, or empty text, end with a zero-length
        ' chunk that is still inserted.
        intMaxLoop = Text.Length \ 2000

        For i = 0 To intMaxLoop
            ' Logs a marker whenever the text is 2000 characters or longer and needs a second
            ' chunk.
            If i = 1 Then
                Call LogEntry("1", LogLevel.LowLevelLog)
            End If
            intStart = i * 2000
            If (intStart + 2000) > Text.Length Then
                intLength = Text.Length - intStart
            Else
                intLength = 2000
            End If

            ' Every chunk of a paragraph gets the same "l,t,r,b" coordinate string, a single-space
            ' LinkTo and LinkToType 4; only Custom_1 differs.
            strSQL = "INSERT INTO CatalogHotSpots (Page_ID, Coordinates, LinkTo, LinkToType, Custom_1) VALUES(" & lngPageID.ToString & ", " & LiveServerADO.GetValueString(l & "," & t & "," & r & "," & b) & ",' ',4," & LiveServerADO.GetValueString(Text.Substring(intStart, intLength)) & ")"

            If objDBLayer.ExecuteQuery(strSQL) = False Then
                Call LogEntry("Unable to Execute Query " & strSQL & " - " & objDBLayer.ADOErrors, LogLevel.LowLevelLog)
            End If
        Next

        If Not objDBLayer.Connection Is Nothing Then
            objDBLayer.Connection.Dispose()
        End If

        objDBLayer = Nothing

        Exit Sub
Errorhandler:
        Call LogEntry(Err.Description, LogLevel.LowLevelLog)
        If Not objDBLayer.Connection Is Nothing Then
            objDBLayer.Connection.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Same progress write as the module's version, but a failing query is caught and logged
    ''' together with ADOErrors, so it cannot abort ProcessDocument's page loop.
    ''' </summary>
    Private Shared Sub UpdateJob(ByVal JobGUID As String, ByVal PageNo As Integer, ByVal CurrentSection As Integer, ByVal TotalSections As Integer)
        Dim objDBLayer As DBLayer
        Dim strSQL As String
        Dim intPercent As Single

        objDBLayer = New DBLayer

        If TotalSections > 0 Then
            intPercent = ((CurrentSection / TotalSections) * 100)
        Else
            intPercent = 0
        End If

        strSQL = "UPDATE Jobs SET CurrentPage = " & PageNo & ", LastAccessed = " & LiveServerADO.GetValueString(Now()) & ", StatusPercent = " & intPercent.ToString & " WHERE GUID = " & LiveServerADO.GetValueString(JobGUID)

        Try
            If objDBLayer.ExecuteQuery(strSQL) = False Then
                Call LogEntry("Unable to Execute Query " & strSQL & " - " & objDBLayer.ADOErrors, LogLevel.LowLevelLog)
            End If

            If Not objDBLayer.Connection Is Nothing Then
                objDBLayer.Connection.Dispose()
            End If
        Catch ex As Exception
            Call LogEntry("Update Job - " & ex.Message, LogLevel.LowLevelLog)
        End Try

        objDBLayer = Nothing
    End Sub

End Class
