' Builds a PowerPoint report by reading a line-oriented content file and filling a template
' presentation through PowerPoint COM automation. CreateFile first parses the whole content file
' with ReadGeneralBlock, ReadPictureBlock and ReadPictureBlock_User, which lean on TrimToNext,
' GetToken and the Leftof/Rightof string helpers, and closes the file before PowerPoint is
' started. It then opens the template in a window, moves to fixed slide numbers with GotoSlide,
' and swaps placeholder text and image shapes on the slide held by that window's selection.
' Picture sections duplicate their template slide once for each extra picture, and are filled from
' the highest slide number down so that inserted copies never shift a slide still waiting to be
' filled. The finished deck is saved under a new path and the COM objects are released.
Imports System.Collections.Specialized
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO

Public Class PPTReport
    ''' <summary>
    ''' Template slide numbers, 1-based as GotoSlide takes them; the picture sections use 16 to 22
    ''' and are visited from USER_PIC down to PT_P_PIC.
    ''' </summary>
    Public Const PROGRAM_PAGE As Integer = 1
    Public Const INTRO_PAGE1 As Integer = 3
    Public Const INTRO_PAGE2 As Integer = 4
    Public Const INFO_MODEL As Integer = 5
    Public Const INFO_MODEL_PIC As Integer = 6
    Public Const INFO_MAT As Integer = 7
    Public Const INFO_PRO_FLPK As Integer = 8
    Public Const INFO_PRO_COOL As Integer = 9
    Public Const INFO_PRO_WARP As Integer = 10
    Public Const SUM_FLOW As Integer = 11
    Public Const SUM_PACK As Integer = 12
    Public Const SUM_COOL As Integer = 13
    Public Const SUM_WARP As Integer = 14
    Public Const SPECIAL_NOTE As Integer = 15
    Public Const PT_P_PIC As Integer = 16
    Public Const PT_R_PIC As Integer = 17
    Public Const FLOW_PIC As Integer = 18
    Public Const PACK_PIC As Integer = 19
    Public Const COOL_PIC As Integer = 20
    Public Const WARP_PIC As Integer = 21
    Public Const USER_PIC As Integer = 22

    ''' <summary>
    ''' These fields hold the COM objects of one CreateFile run; only objApp and objPres are
    ''' released at its end, and the helper methods work from the DocumentWindow passed to them
    ''' instead.
    ''' </summary>
    Private objApp As Microsoft.Office.Interop.PowerPoint.Application
    Private objPresSet As Presentations
    Private objPres As Presentation
    Private objSlides As Slides
    Private objSlide As Slide
    Private objTextRng As TextRange

    ''' <summary>
    ''' Most reads of the content file are positional, so a line missing or added anywhere shifts
    ''' every later field. The template must have the slide numbers above, text shapes holding the
    ''' EVMETO_ tags and picture placeholders whose alternative text holds IMAGE1 or IMAGE2.
    ''' </summary>
    Public Sub CreateFile(ByVal sTemplatePath As String, ByVal sCntPath As String, ByVal sOutputPath As String)
        'define slide type string
        Dim sTagArray As StringCollection = New StringCollection
        sTagArray.Add("[Cover]")
        sTagArray.Add("[Introduction]")
        sTagArray.Add("[Summary]")
        sTagArray.Add("[Note]")
        sTagArray.Add("[Figures_PT]")
        sTagArray.Add("[Figures_MV]")
        sTagArray.Add("[Figures_ADD]")
        sTagArray.Add("[INFO_MODEL]")
        sTagArray.Add("[INFO_MATERIAL]")
        sTagArray.Add("[INFO_PROCESS_FLPK]")
        sTagArray.Add("[INFO_PROCESS_COOL]")
        sTagArray.Add("[INFO_PROCESS_WARP]")
        sTagArray.Add("[SUMMARY_FLOW]")
        sTagArray.Add("[SUMMARY_PACK]")
        sTagArray.Add("[SUMMARY_COOL]")
        sTagArray.Add("[SUMMARY_WARP]")
        sTagArray.Add("[EOF]")
        'define config parameter
        Dim sTitle As String
        Dim sDate As String
        Dim sDept As String
        Dim sInst As String
        Dim sUser As String
        'define general block parameter
        Dim sIntroduction As String = ""
        Dim sSummary As String = ""
        Dim sNote As String = ""
        Dim sProgram As String = ""
        Dim sModelInfo As String = ""
        Dim sMaterial As String = ""
        Dim sProcessSetFLPK As String = ""
        Dim sProcessSetCOOL As String = ""
        Dim sProcessSetWARP As String = ""
        Dim sSummaryFLOW As String = ""
        Dim sSummaryPACK As String = ""
        Dim sSummaryCOOL As String = ""
        Dim sSummaryWARP As String = ""
        Dim sCoverPicFile As String
        Dim sFlowMovieFile As String
        Dim sWarpMovieFile As String
        Dim sItemTitle As String
        Dim sModelPicFile2 As String
        Dim sModelPicFile1 As String
        Dim sFilePath As String
        'define picture block parameter
        Dim sSlidePT_File As StringCollection = New StringCollection
        Dim sSlideMV_File As StringCollection = New StringCollection
        Dim sSlidePT_User_File As StringCollection = New StringCollection
        Dim sSlidePT_Description As StringCollection = New StringCollection
        Dim sSlideMV_Description As StringCollection = New StringCollection
        Dim sSlidePT_User_Description As StringCollection = New StringCollection
        Dim sSlidePT_User_Title As StringCollection = New StringCollection

        Dim i As Integer
        Dim j As Integer
        Dim sItemPath As String
        Dim sItemDescription As String
        Dim fileReader As StreamReader 'use .net net streamreader to aoid vb-style box
        ' The first line must equal the header string exactly; otherwise the run stops before
        ' PowerPoint is started and no output is written.
        fileReader = New StreamReader(sCntPath)
        If fileReader.ReadLine <> "2009 1.0" Then
            MessageBox.Show("PowerPoint Generate Failure( Old Version error )")
            fileReader.Close()
            Exit Sub
        End If
        'read title
        fileReader.ReadLine()
        sTitle = fileReader.ReadLine()
        'read date
        sDate = fileReader.ReadLine()
        'read department
        sDept = fileReader.ReadLine()
        'read institution
        sInst = fileReader.ReadLine()
        'read author
        sUser = fileReader.ReadLine()
        'continous to read to next datahead line
        fileReader.ReadLine()

        '=============introduction===========
        ReadGeneralBlock(fileReader, sIntroduction, sTagArray)
        ReadGeneralBlock(fileReader, sSummary, sTagArray)
        ReadGeneralBlock(fileReader, sNote, sTagArray)
        '=============figures & files========
        ReadPictureBlock(fileReader, sSlidePT_File, sTagArray, sSlidePT_Description, True)
        ' After a picture block the reader sits just past its last "@@@@@@@@@@@@" marker; this
        ' ReadLine skips the one line that separates it from the next block.
        fileReader.ReadLine()
        ReadPictureBlock(fileReader, sSlideMV_File, sTagArray, sSlideMV_Description, False)
        fileReader.ReadLine()

        ReadPictureBlock_User(fileReader, sSlidePT_User_File, sTagArray, sSlidePT_User_Description, sSlidePT_User_Title)
        fileReader.ReadLine()
        '=============read config file=======
        sCoverPicFile = fileReader.ReadLine()
        sFlowMovieFile = fileReader.ReadLine()
        sWarpMovieFile = fileReader.ReadLine()
        sModelPicFile2 = fileReader.ReadLine()
        sModelPicFile1 = fileReader.ReadLine()
        fileReader.ReadLine()
        '============input slidesum==========
        ReadGeneralBlock(fileReader, sProgram, sTagArray)
        ReadGeneralBlock(fileReader, sModelInfo, sTagArray)
        ReadGeneralBlock(fileReader, sMaterial, sTagArray)
        ReadGeneralBlock(fileReader, sProcessSetFLPK, sTagArray)
        ReadGeneralBlock(fileReader, sProcessSetCOOL, sTagArray)
        ReadGeneralBlock(fileReader, sProcessSetWARP, sTagArray)
        ReadGeneralBlock(fileReader, sSummaryFLOW, sTagArray)
        ReadGeneralBlock(fileReader, sSummaryPACK, sTagArray)
        ReadGeneralBlock(fileReader, sSummaryCOOL, sTagArray)
        ReadGeneralBlock(fileReader, sSummaryWARP, sTagArray)

        'flush the line "[EOF]"
        fileReader.Close()
        '====================================
        'create powerpoint file
        Try
            'create PowerPoint application
            objApp = New ApplicationClass
        Catch ex As Exception
            MessageBox.Show("Can't find Microsoft PowerPoint.")
            Environment.Exit(Environment.ExitCode)
        End Try
        'create PowerPoint presentation
        objApp.Visible = MsoTriState.msoTrue
        objApp.WindowState = PpWindowState.ppWindowMinimized
        objPresSet = objApp.Presentations

        Try
            ' Opened not read-only, not untitled and with a window; that window is the one the
            ' search below looks for.
            objPres = objPresSet.Open(sTemplatePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
        Catch ex As Exception
            ' A template that cannot be opened ends the run, so the PowerPoint started above is quit,
            ' unless it shows other presentations.
            If objApp.Windows.Count <= 0 Then
                objApp.Quit()
            End If
            Throw
        End Try

        objSlides = objPres.Slides

        ' ActiveWindow may belong to another presentation already open in the same PowerPoint, so
        ' all windows are searched for the one showing objPres; if none matches, ActiveWindow is
        ' kept.
        Dim curWindow As DocumentWindow = objApp.ActiveWindow
        For i = 1 To objApp.Windows.Count
            If objApp.Windows(i).Presentation Is objPres Then
                curWindow = objApp.Windows(i)
                curWindow.Activate()
                Exit For
            End If
        Next

        ' Every fill step goes to its slide first, because ReplaceFindTextShape and
        ' FindImageShapeAndAddPicture act on Selection.SlideRange, the slide the view is on; the
        ' window is minimized again after each move.
        curWindow.View.GotoSlide(PROGRAM_PAGE)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ' Only the first shape on the slide whose text contains the tag is changed, with every
        ' occurrence of the tag in that shape replaced.
        ReplaceFindTextShape(curWindow, "EVMETO_PROGRAM", sProgram)

        'cover info
        curWindow.View.GotoSlide(INTRO_PAGE1)
        objApp.WindowState = PpWindowState.ppWindowMinimized

        ReplaceFindTextShape(curWindow, "EVMETO_TITLE", sTitle)
        ReplaceFindTextShape(curWindow, "EVMETO_DATE", sDate)
        ReplaceFindTextShape(curWindow, "EVMETO_DEPART", sDept)
        ReplaceFindTextShape(curWindow, "EVMETO_INSTITUTE", sInst)
        ReplaceFindTextShape(curWindow, "EVMETO_AUTHOR", sUser)
        ' The same cover picture goes on both introduction slides.
        FindImageShapeAndAddPicture(curWindow, "IMAGE1", sCoverPicFile)


        curWindow.View.GotoSlide(INTRO_PAGE2)
        objApp.WindowState = PpWindowState.ppWindowMinimized

        ReplaceFindTextShape(curWindow, "EVMETO_INTRODUCTION", sIntroduction)
        FindImageShapeAndAddPicture(curWindow, "IMAGE1", sCoverPicFile)

        curWindow.View.GotoSlide(INFO_MODEL)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_SUM_MODEL", sModelInfo)

        curWindow.View.GotoSlide(INFO_MAT)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_SUM_POLYMER", sMaterial)

        curWindow.View.GotoSlide(INFO_PRO_FLPK)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_CONDITION_FLPK", sProcessSetFLPK)

        curWindow.View.GotoSlide(INFO_PRO_COOL)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_CONDITION_COOL", sProcessSetCOOL)

        curWindow.View.GotoSlide(INFO_PRO_WARP)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_CONDITION_WARP", sProcessSetWARP)

        curWindow.View.GotoSlide(SUM_FLOW)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_RESULT_FLOW", sSummaryFLOW)

        curWindow.View.GotoSlide(SUM_PACK)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_RESULT_PACK", sSummaryPACK)

        curWindow.View.GotoSlide(SUM_COOL)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_RESULT_COOL", sSummaryCOOL)

        curWindow.View.GotoSlide(SUM_WARP)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "EVMETO_RESULT_WARP", sSummaryWARP)

        curWindow.View.GotoSlide(SPECIAL_NOTE)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ReplaceFindTextShape(curWindow, "SIMPE_NOTE", sNote)


        'calculate total pic number and generate slide
        Dim nPT_P_Pic As Integer = 0
        Dim nPT_R_Pic As Integer = 0
        Dim nFlow_Pic As Integer = 0
        Dim nPack_Pic As Integer = 0
        Dim nCool_Pic As Integer = 0
        Dim nWarp_Pic As Integer = 0
        Dim nUser_Pic As Integer = 0

        Dim s As String
        For Each s In sSlidePT_File
            If s.Contains("_PT_P_") Then
                nPT_P_Pic = nPT_P_Pic + 1
            End If
            If s.Contains("_PT_R_") Then
                nPT_R_Pic = nPT_R_Pic + 1
            End If
        Next

        For Each s In sSlideMV_File
            If s.Contains("_FLOW_") Then
                nFlow_Pic = nFlow_Pic + 1
            End If
            If s.Contains("_PACK_") Then
                nPack_Pic = nPack_Pic + 1
            End If
            If s.Contains("_COOL_") Then
                nCool_Pic = nCool_Pic + 1
            End If
            If s.Contains("_WARP_") Then
                nWarp_Pic = nWarp_Pic + 1
            End If
        Next

        ' Holds only entries whose file existed while the content file was parsed, as
        ' ReadPictureBlock_User drops the rest.
        nUser_Pic = sSlidePT_User_File.Count

        ' -1 means stay on the template slide just visited; any other value is the index of a
        ' clean copy waiting for the next picture.
        Dim nSlideIndex As Integer
        nSlideIndex = -1

        'Add User Pic
        curWindow.View.GotoSlide(USER_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ' With no pictures the template slide stays in the deck, labeled "No Data" with an empty
        ' description.
        If nUser_Pic = 0 Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If
        For i = 0 To sSlidePT_User_File.Count - 1
            sItemPath = sSlidePT_User_File(i)
            sItemDescription = sSlidePT_User_Description(i)

            ' With three pictures on slide 22: the first pass copies 22 to 23 (count 3 to 2) and
            ' fills 22; the second goes to 23, copies it to 24 (2 to 1) and fills 23; the third
            ' goes to 24, where a count of 1 makes no copy, and fills it. Three slides result,
            ' none left blank.
            If nSlideIndex <> -1 Then
                curWindow.View.GotoSlide(nSlideIndex)
                objApp.WindowState = PpWindowState.ppWindowMinimized
            End If

            ' The copy is taken before the picture and text go in, so it is still an unfilled
            ' template for the next picture.
            If nUser_Pic - 1 > 0 Then
                nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                nUser_Pic = nUser_Pic - 1
            End If
            FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
            ' Title, description and file share index i, since ReadPictureBlock_User adds to all
            ' three lists together.
            sItemTitle = sSlidePT_User_Title(i)
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
        Next

        ' Reset so the warp section starts on its own template slide, not on a copy left from the
        ' user section.
        nSlideIndex = -1
        'Add Warp 
        curWindow.View.GotoSlide(WARP_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ' "No Data" is written only when there are neither warp pictures nor a warp movie file.
        If nWarp_Pic = 0 And File.Exists(sWarpMovieFile) = False Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If
        If File.Exists(sWarpMovieFile) Then
            ' The movie goes on the template slide. When pictures follow, a copy is made first, and
            ' nSlideIndex points at it, so the first picture in the loop below lands on the copy and
            ' not on the movie slide.
            If nWarp_Pic > 0 Then nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
            sFilePath = sWarpMovieFile
            ' The extension is the lowercased text after the last dot, so "Warp.AVI" gives "avi"
            ' and is added as a media object, while any other extension goes through AddPicture.
            ' With no dot, j is -1 and the whole lowercased path is compared.
            sFilePath = sFilePath.ToLower()
            j = sFilePath.LastIndexOf(".")
            sFilePath = sFilePath.Substring(j + 1)
            If File.Exists(sWarpMovieFile) = False Then
                MessageBox.Show(sWarpMovieFile + " not found.")
            End If
            FindImageShapeAndAddPicture(curWindow, "IMAGE1", sWarpMovieFile, sFilePath <> "avi")
            sItemTitle = sWarpMovieFile
            ' The title is the file name without extension: "C:\out\warp.avi" gives "warp.avi",
            ' then "warp". LastLeftof needs a dot in the name.
            sItemTitle = LastLeftof(LastRightof(sItemTitle, "\"), ".")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If

        For i = 0 To sSlideMV_File.Count - 1
            sItemPath = sSlideMV_File(i)
            sItemDescription = sSlideMV_Description(i)
            ' Only "_WARP_" entries are used, in the order they appear in the content file;
            ' descriptions share the index i with the paths.
            If sItemPath.Contains("_WARP_") = True Then
                If nSlideIndex <> -1 Then
                    curWindow.View.GotoSlide(nSlideIndex)
                    objApp.WindowState = PpWindowState.ppWindowMinimized
                End If

                If nWarp_Pic - 1 > 0 Then
                    nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                    nWarp_Pic = nWarp_Pic - 1
                End If
                FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
                sItemTitle = sItemPath
                ' "C:\r\job_WARP_Deflection.png" gives "Deflection.png" after the last marker,
                ' then "Deflection".
                sItemTitle = LastLeftof(LastRightof(sItemTitle, "_WARP_"), ".")
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
            End If
        Next

        'Add Cool
        nSlideIndex = -1
        curWindow.View.GotoSlide(COOL_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        If nCool_Pic = 0 Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If
        For i = 0 To sSlideMV_File.Count - 1
            sItemPath = sSlideMV_File(i)
            sItemDescription = sSlideMV_Description(i)
            If sItemPath.Contains("_COOL_") = True Then
                If nSlideIndex <> -1 Then
                    curWindow.View.GotoSlide(nSlideIndex)
                    objApp.WindowState = PpWindowState.ppWindowMinimized
                End If

                If nCool_Pic - 1 > 0 Then
                    nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                    nCool_Pic = nCool_Pic - 1
                End If
                FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
                sItemTitle = sItemPath
                ' "D:\r\a_COOL_Time.png" becomes "Time.png", then "Time".
                sItemTitle = LastLeftof(LastRightof(sItemTitle, "_COOL_"), ".")
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
            End If
        Next

        'Add PACK
        nSlideIndex = -1
        ' Packing pictures, same pattern as cooling, titled by the text after the last "_PACK_".
        curWindow.View.GotoSlide(PACK_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        If nPack_Pic = 0 Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If
        For i = 0 To sSlideMV_File.Count - 1
            sItemPath = sSlideMV_File(i)
            sItemDescription = sSlideMV_Description(i)
            If sItemPath.Contains("_PACK_") = True Then
                If nSlideIndex <> -1 Then
                    curWindow.View.GotoSlide(nSlideIndex)
                    objApp.WindowState = PpWindowState.ppWindowMinimized
                End If

                If nPack_Pic - 1 > 0 Then
                    nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                    nPack_Pic = nPack_Pic - 1
                End If
                FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
                sItemTitle = sItemPath
                sItemTitle = LastLeftof(LastRightof(sItemTitle, "_PACK_"), ".")
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
            End If
        Next

        'FLOW picture
        nSlideIndex = -1
        curWindow.View.GotoSlide(FLOW_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        If nFlow_Pic = 0 And File.Exists(sFlowMovieFile) = False Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If

        If File.Exists(sFlowMovieFile) Then
            ' As with warp, the movie stays on the template slide, and a copy is made for the
            ' pictures only when there are any.
            If nFlow_Pic > 0 Then nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
            sFilePath = sFlowMovieFile
            sFilePath = sFilePath.ToLower()
            j = sFilePath.LastIndexOf(".")
            sFilePath = sFilePath.Substring(j + 1)
            If File.Exists(sFlowMovieFile) = False Then
                MessageBox.Show(sFlowMovieFile + " not found.")
            End If
            FindImageShapeAndAddPicture(curWindow, "IMAGE1", sFlowMovieFile, sFilePath <> "avi")
            sItemTitle = sFlowMovieFile
            sItemTitle = LastLeftof(LastRightof(sItemTitle, "\"), ".")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If


        For i = 0 To sSlideMV_File.Count - 1
            sItemPath = sSlideMV_File(i)
            sItemDescription = sSlideMV_Description(i)
            If sItemPath.Contains("_FLOW_") = True Then
                If nSlideIndex <> -1 Then
                    curWindow.View.GotoSlide(nSlideIndex)
                    objApp.WindowState = PpWindowState.ppWindowMinimized
                End If

                If nFlow_Pic - 1 > 0 Then
                    nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                    nFlow_Pic = nFlow_Pic - 1
                End If
                FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
                sItemTitle = sItemPath
                sItemTitle = LastLeftof(LastRightof(sItemTitle, "_FLOW_"), ".")
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
            End If
        Next

        'PT_R
        nSlideIndex = -1
        curWindow.View.GotoSlide(PT_R_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        If nPT_R_Pic = 0 Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If

        For i = 0 To sSlidePT_File.Count - 1
            sItemPath = sSlidePT_File(i)
            sItemDescription = sSlidePT_Description(i)
            If sItemPath.Contains("_PT_R_") = True Then
                If nSlideIndex <> -1 Then
                    curWindow.View.GotoSlide(nSlideIndex)
                    objApp.WindowState = PpWindowState.ppWindowMinimized
                End If

                If nPT_R_Pic - 1 > 0 Then
                    nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                    nPT_R_Pic = nPT_R_Pic - 1
                End If
                FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
                sItemTitle = sItemPath
                ' The PT titles drop one more field after the marker:
                ' "D:\r\job_PT_R_3_Pressure.png" gives "3_Pressure.png", then "Pressure.png" after
                ' the first underscore, then "Pressure".
                sItemTitle = LastLeftof(Rightof(LastRightof(sItemTitle, "_PT_R_"), "_"), ".")
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
            End If
        Next

        'PT_P
        nSlideIndex = -1
        ' PT_P is the lowest picture slide, so it is filled last among the picture sections.
        curWindow.View.GotoSlide(PT_P_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        If nPT_P_Pic = 0 Then
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", "No Data")
            ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", "")
        End If
        For i = 0 To sSlidePT_File.Count - 1
            sItemPath = sSlidePT_File(i)
            sItemDescription = sSlidePT_Description(i)
            If sItemPath.Contains("_PT_P_") = True Then
                If nSlideIndex <> -1 Then
                    curWindow.View.GotoSlide(nSlideIndex)
                    objApp.WindowState = PpWindowState.ppWindowMinimized
                End If

                If nPT_P_Pic - 1 > 0 Then
                    nSlideIndex = curWindow.Selection.SlideRange.Duplicate.SlideIndex
                    nPT_P_Pic = nPT_P_Pic - 1
                End If
                FindImageShapeAndAddPicture(curWindow, "IMAGE1", sItemPath)
                sItemTitle = sItemPath
                sItemTitle = LastLeftof(Rightof(LastRightof(sItemTitle, "_PT_P_"), "_"), ".")
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_TITLE", sItemTitle)
                ReplaceFindTextShape(curWindow, "EVMETO_FIGURES_DES", sItemDescription)
            End If
        Next

        nSlideIndex = -1
        ' INFO_MODEL_PIC lies before every duplicated section, so its index is unchanged at this
        ' point.
        curWindow.View.GotoSlide(INFO_MODEL_PIC)
        objApp.WindowState = PpWindowState.ppWindowMinimized
        ' Each model picture is checked here first, so a missing one is skipped without the
        ' message box that FindImageShapeAndAddPicture would show.
        If File.Exists(sModelPicFile1) Then
            FindImageShapeAndAddPicture(curWindow, "IMAGE1", sModelPicFile1)
        End If
        If File.Exists(sModelPicFile2) Then
            ' The second model picture path read from the content file goes into the IMAGE2
            ' placeholder and the first into IMAGE1.
            FindImageShapeAndAddPicture(curWindow, "IMAGE2", sModelPicFile2)
        End If

        Try
            ' Saved under the new path in the default format, with msoTriStateMixed passed for
            ' font embedding. A COMException only shows a message, and the code goes on to close
            ' the presentation either way.
            objPres.SaveAs(sOutputPath, PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
        Catch comex As COMException
            MessageBox.Show("Unknow Exception (File " & sOutputPath & " has opened?)")
        End Try
        Try
            ' The Finally part runs even if Close fails, so PowerPoint is still quit and released.
            objPres.Close()
            Marshal.FinalReleaseComObject(objPres)
        Finally
            ' PowerPoint is quit only when no windows remain, so presentations the user already
            ' had open keep it running.
            If objApp.Windows.Count <= 0 Then
                objApp.Quit()
            End If
            Marshal.FinalReleaseComObject(objApp)
            GC.Collect()
        End Try

    End Sub

    ''' <summary>
    ''' Collects lines into strRead, joined by carriage returns (PowerPoint's paragraph break),
    ''' until a line equal to a tag entry or the end of the stream. The tag line is consumed and not
    ''' stored. A tag as the very next line gives "".
    ''' </summary>
    Public Sub ReadGeneralBlock(ByRef file As StreamReader, ByRef strRead As String, ByRef sTagArray As StringCollection)
        Dim str As String = ""
        Dim bReadOver As Boolean = False

        strRead = ""

        ' Lines "a", "b", "[Note]" build "a" CR "b" CR, and the final trim leaves "a" CR "b".
        While (bReadOver = False)
            str = file.ReadLine
            Dim item As String
            For Each item In sTagArray
                If str = item Then
                    bReadOver = True
                    Exit For
                End If
            Next
            If bReadOver = True Then
                Exit While
            End If
            strRead = strRead + str + Chr(13)
            ' A block that runs to the end of the stream stops after its last line instead of
            ' waiting for a tag.
            If (file.Peek() < 0) Then
                Exit While
            End If
        End While

        ' Removes every trailing carriage return, including those from empty lines at the block's
        ' end.
        strRead = strRead.TrimEnd(vbCr)

    End Sub
    ''' <summary>
    ''' Reads a count line and that many entries. Each entry is one line starting with a numeric
    ''' flag, then description lines up to a line of exactly "@@@@@@@@@@@@". Only flag 1 entries are
    ''' kept, their path into sFileArray and description into sDescriptionArray at the same index.
    ''' </summary>
    Public Sub ReadPictureBlock(ByRef file As StreamReader, ByRef sFileArray As StringCollection, ByRef sTagArray As StringCollection, ByRef sDescriptionArray As StringCollection, ByVal bPTBlock As Boolean)
        Dim sBuf As String
        Dim sDescription As String
        Dim sFlag As String = ""
        sBuf = file.ReadLine
        Dim nFlag As Integer
        Dim nPTIndex As Integer
        ' The count line must be an integer string, or CInt throws; a count of 0 reads nothing
        ' further.
        For nPTIndex = 1 To CInt(sBuf)
            sBuf = file.ReadLine
            ' Token index 0 gives the first token, as GetToken treats 0 and 1 alike; the flag must
            ' be an integer string.
            GetToken(sBuf, sFlag, 0)
            nFlag = CInt(sFlag)
            If nFlag = 1 Then
                ' PT entry lines hold one token between the flag and the path, and the other lines
                ' hold four. The flag goes first, then those tokens, and the rest of the line,
                ' spaces included, is the path.
                TrimToNext(sBuf, sBuf)
                If bPTBlock Then
                    TrimToNext(sBuf, sBuf)
                Else
                    TrimToNext(sBuf, sBuf)
                    TrimToNext(sBuf, sBuf)
                    TrimToNext(sBuf, sBuf)
                    TrimToNext(sBuf, sBuf)
                End If
                ' The path is kept as written, spaces included, because TrimToNext returns the
                ' whole rest of the line.
                sFileArray.Add(sBuf)
            End If

            sDescription = ""
            ' The first test sees the entry line, not a marker, so at least one more line is read;
            ' the marker line itself is consumed and not added.
            While (sBuf <> "@@@@@@@@@@@@")
                sBuf = file.ReadLine
                If sBuf <> "@@@@@@@@@@@@" Then
                    sDescription = sDescription + sBuf + Chr(13)
                Else
                    sDescription = sDescription.TrimEnd(vbCr)
                End If
            End While
            ' Description lines of other flags are still read so the reader stays aligned, but
            ' only flag 1 entries keep them, which holds the two lists to the same length.
            If nFlag = 1 Then
                sDescriptionArray.Add(sDescription)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Like ReadPictureBlock, but the entry text after the flag is "title | path". Entries are kept
    ''' only when the flag is 1 and the file exists, and then title, path and description go into
    ''' their three lists at the same index.
    ''' </summary>
    Public Sub ReadPictureBlock_User(ByRef file As StreamReader, ByRef sFileArray As StringCollection, ByRef sTagArray As StringCollection, ByRef sDescriptionArray As StringCollection, ByRef sTitleArray As StringCollection)
        Dim sBuf As String
        Dim sDescription As String
        Dim sTitle As String
        Dim sFile As String
        Dim sFlag As String = ""

        sBuf = file.ReadLine
        Dim nFlag As Integer
        Dim nPTIndex As Integer
        For nPTIndex = 1 To CInt(sBuf)
            sBuf = file.ReadLine
            GetToken(sBuf, sFlag, 0)
            nFlag = CInt(sFlag)
            If nFlag = 1 Then
                TrimToNext(sBuf, sBuf)
                ' Split at the last bar: "Cavity view | C:\p\a b.png" gives title "Cavity view"
                ' and file "C:\p\a b.png". A bar inside the title stays in the title.
                sTitle = LastLeftof(sBuf, "|")
                sTitle = sTitle.Trim()
                sFile = LastRightof(sBuf, "|")
                sFile = sFile.Trim()
                ' A missing file turns the flag to 0, so the entry's description is read but
                ' dropped together with it.
                If System.IO.File.Exists(sFile) = False Then
                    nFlag = 0
                End If
                If nFlag = 1 Then
                    sTitleArray.Add(sTitle)
                    sFileArray.Add(sFile)
                End If
            End If
            sDescription = ""
            While (sBuf <> "@@@@@@@@@@@@")
                sBuf = file.ReadLine
                If sBuf <> "@@@@@@@@@@@@" Then
                    sDescription = sDescription + sBuf + Chr(13)
                Else
                    sDescription = sDescription.TrimEnd(vbCr)
                End If
            End While
            If nFlag = 1 Then
                sDescriptionArray.Add(sDescription)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns str without its first whitespace-separated token: "1 2 C:\a b.png" gives "2 C:\a
    ''' b.png". Empty, all-whitespace or one-token input gives "".
    ''' </summary>
    Public Sub TrimToNext(ByVal str As String, ByRef retStr As String)
        str = str.TrimStart()
        If str = "" Then
            retStr = ""
            Exit Sub
        End If

        Dim i As Integer
        ' Starts at index 1 because the TrimStart above makes index 0 a non-space.
        For i = 1 To str.Length - 1
            If str(i) = " " _
                OrElse str(i) = vbCr OrElse str(i) = vbLf OrElse str(i) = vbCrLf OrElse str(i) = vbTab Then
                Exit For
            End If
        Next
        ' With no separator the loop runs out and leaves i at the length, e.g. "x" gives i = 1;
        ' the whole line is one token, so nothing remains.
        If i = str.Length Then
            retStr = ""
            Exit Sub
        End If

        ' Removes the token and one separator character; the TrimStart then drops any further
        ' whitespace.
        str = str.Remove(0, i + 1)
        str = str.TrimStart
        retStr = str

    End Sub
    ''' <summary>
    ''' Returns the token numbered nonzero_token_num, counted from 1, with 0 and 1 both giving the
    ''' first. "1 C:\x.png" with 0 gives "1". If the line has fewer tokens, "" is returned.
    ''' </summary>
    Public Sub GetToken(ByVal str As String, ByRef retStr As String, ByVal nonzero_token_num As Integer)
        str = str.TrimStart
        If str = "" Then
            retStr = ""
            Exit Sub
        End If
        Dim i As Integer
        For i = 1 To nonzero_token_num - 1
            TrimToNext(str, str)
            If str = "" Then
                retStr = ""
                Exit Sub
            End If
        Next

        For i = 1 To str.Length - 1
            If str(i) = " " _
                OrElse str(i) = vbCr OrElse str(i) = vbLf OrElse str(i) = vbCrLf OrElse str(i) = vbTab Then
                Exit For
            End If
        Next

        ' With no separator after the token, i ends at the length, so the whole remaining string
        ' is the token.
        str = str.Substring(0, i)
        retStr = str

    End Sub

    ''' <summary>
    ''' Text before the first occurrence of value; value must occur, or the index of -1 makes
    ''' Substring throw.
    ''' </summary>
    Public Function Leftof(ByVal str As String, ByVal value As String) As String
        Dim nIndex As Integer
        nIndex = str.IndexOf(value)
        str = str.Substring(0, nIndex)
        Return str
    End Function
    ''' <summary>
    ''' Text after the first occurrence of value: Rightof("3_Pressure.png", "_") gives
    ''' "Pressure.png".
    ''' </summary>
    Public Function Rightof(ByVal str As String, ByVal value As String) As String
        Dim nIndex As Integer
        nIndex = str.IndexOf(value)
        str = str.Substring(nIndex + value.Length, str.Length - nIndex - value.Length)
        Return str
    End Function
    ''' <summary>
    ''' Text before the last occurrence of value, e.g. "warp.avi" with "." gives "warp"; value must
    ''' occur, or Substring throws.
    ''' </summary>
    Public Function LastLeftof(ByVal str As String, ByVal value As String) As String
        Dim nIndex As Integer
        nIndex = str.LastIndexOf(value)
        str = str.Substring(0, nIndex)
        Return str
    End Function
    ''' <summary>
    ''' Text after the last occurrence of value: "C:\out\warp.avi" with "\" gives "warp.avi". A
    ''' one-character value that is absent gives index -1, so the whole string comes back.
    ''' </summary>
    Public Function LastRightof(ByVal str As String, ByVal value As String) As String
        Dim nIndex As Integer
        nIndex = str.LastIndexOf(value)
        str = str.Substring(nIndex + value.Length, str.Length - nIndex - value.Length)
        Return str
    End Function

    ''' <summary>
    ''' Selects each shape on the current slide in turn, with all its text, and stops at the first
    ''' whose text contains sTag, leaving that shape and text selected. Shapes whose text access
    ''' throws a COMException or ArgumentException, such as those without text, are passed over.
    ''' </summary>
    Public Sub FindTextShape(ByRef CurWindow As DocumentWindow, ByVal sTag As String)
        Dim i As Integer
        Dim nLength As Integer
        For i = 1 To CurWindow.Selection.SlideRange.Shapes.Count
            Try
                nLength = CurWindow.Selection.SlideRange.Shapes(i).TextFrame.TextRange.Length
                CurWindow.Selection.SlideRange.Shapes(i).Select(MsoTriState.msoTrue)
                ' Characters(1, nLength) covers the whole text, so the selection spans the full
                ' shape text.
                CurWindow.Selection.SlideRange.Shapes(i).TextFrame.TextRange.Characters(1, nLength).Select()
                If CurWindow.Selection.SlideRange.Shapes(i).TextFrame.TextRange.Text.Contains(sTag) Then
                    Exit Sub
                End If
            Catch comex As COMException

            Catch ex As System.ArgumentException

            End Try
        Next

    End Sub
    ''' <summary>
    ''' Works on the slide under the window's selection, so callers go to the slide first. The text
    ''' of the first shape containing sTag is rewritten with every occurrence replaced, and the
    ''' search stops there. If no shape holds the tag, nothing changes.
    ''' </summary>
    Public Sub ReplaceFindTextShape(ByRef CurWindow As DocumentWindow, ByVal sTag As String, ByVal sNewStr As String)
        Dim i As Integer
        For i = 1 To CurWindow.Selection.SlideRange.Shapes.Count
            Try
                ' Shapes whose text cannot be read throw COMException or ArgumentException; both
                ' are ignored so the search moves on to the next shape.
                If CurWindow.Selection.SlideRange.Shapes(i).TextFrame.TextRange.Text.Contains(sTag) Then
                    CurWindow.Selection.SlideRange.Shapes(i).TextFrame.TextRange.Text = CurWindow.Selection.SlideRange.Shapes(i).TextFrame.TextRange.Text.Replace(sTag, sNewStr)
                    Exit Sub
                End If
            Catch comex As COMException

            Catch ex As System.ArgumentException

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Same search as FindTextShape, but reads the text through the window's Selection after
    ''' selecting each shape; only COMException is caught here.
    ''' </summary>
    Public Sub FindTextShape_2(ByRef CurWindow As DocumentWindow, ByVal sTag As String)
        Dim i As Integer
        Dim nLength As Integer
        For i = 1 To CurWindow.Selection.SlideRange.Shapes.Count
            Try
                CurWindow.Selection.SlideRange.Shapes(i).Select(MsoTriState.msoTrue)
                nLength = CurWindow.Selection.TextRange.Length
                CurWindow.Selection.TextRange.Characters(1, nLength).Select()
                If CurWindow.Selection.TextRange.Text.Contains(sTag) Then
                    Exit Sub
                End If
            Catch comex As COMException
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Selects the first shape on the current slide whose alternative text contains sTag; shapes
    ''' that throw a COMException are passed over.
    ''' </summary>
    Public Sub FindImageShape(ByRef CurWindow As DocumentWindow, ByVal sTag As String)
        Dim i As Integer
        For i = 1 To CurWindow.Selection.SlideRange.Shapes.Count
            Try
                If CurWindow.Selection.SlideRange.Shapes(i).AlternativeText.Contains(sTag) Then
                    CurWindow.Selection.SlideRange.Shapes(i).Select(MsoTriState.msoTrue)
                    Exit Sub
                End If
            Catch comex As COMException
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Places a file over the first shape on the current slide whose alternative text contains
    ''' sTag, using that shape's left, top, width and height. bAddPicOrMedia True adds a picture and
    ''' False a media object. A missing file shows a message and leaves the slide unchanged.
    ''' </summary>
    Public Sub FindImageShapeAndAddPicture(ByRef CurWindow As DocumentWindow, ByVal sTag As String, ByVal sPicture As String, Optional ByVal bAddPicOrMedia As Boolean = True)
        Dim i As Integer
        If File.Exists(sPicture) = False Then
            MessageBox.Show(sPicture + " not found.")
            Exit Sub
        End If

        For i = 1 To CurWindow.Selection.SlideRange.Shapes.Count
            Try
                ' Contains matches substrings, so tag "IMAGE1" also matches alternative text such
                ' as "IMAGE10"; the lowest-numbered match wins.
                If CurWindow.Selection.SlideRange.Shapes(i).AlternativeText.Contains(sTag) Then
                    If bAddPicOrMedia Then
                        ' The picture is embedded rather than linked (LinkToFile false,
                        ' SaveWithDocument true) and laid over the placeholder, which stays on the
                        ' slide.
                        CurWindow.Selection.SlideRange.Shapes.AddPicture(sPicture, MsoTriState.msoFalse, MsoTriState.msoTrue, CurWindow.Selection.SlideRange.Shapes(i).Left, CurWindow.Selection.SlideRange.Shapes(i).Top, CurWindow.Selection.SlideRange.Shapes(i).Width, CurWindow.Selection.SlideRange.Shapes(i).Height)
                    Else
                        CurWindow.Selection.SlideRange.Shapes.AddMediaObject(sPicture, CurWindow.Selection.SlideRange.Shapes(i).Left, CurWindow.Selection.SlideRange.Shapes(i).Top, CurWindow.Selection.SlideRange.Shapes(i).Width, CurWindow.Selection.SlideRange.Shapes(i).Height)
                    End If
                    ' Stops after the first match, so a slide with several matching placeholders
                    ' gets one file.
                    Exit Sub
                End If
            Catch comex As COMException
            End Try
        Next
    End Sub

End Class
