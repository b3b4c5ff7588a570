Option Strict On
Imports Generic.Log

Partial Class CPDF
    ''' <summary>
    ''' DynaPdf selects pcTopDown before it imports the page and places the signature field, so the
    ''' Y value it passes is measured from the top edge of the page.
    ''' </summary>
    Public Enum TPageCoord
        pcBottomUp
        pcTopDown
    End Enum

    ''' <summary>
    ''' None of these members has an explicit value, so VB numbers them from 0 in declaration order
    ''' (dfMM_D = 0, df12HR_MM_SS = 17); inserting or reordering members changes the numbers that
    ''' callers pass on.
    ''' </summary>
    Public Enum TPDFDateTime
        dfMM_D
        dfM_D_YY
        dfMM_DD_YY
        dfMM_YY
        dfD_MMM
        dfD_MMM_YY
        dfDD_MMM_YY
        dfYY_MM_DD
        dfMMM_YY
        dfMMMM_YY
        dfMMM_D_YYYY
        dfMMMM_D_YYYY
        dfM_D_YY_H_MM_TT
        dfM_D_YY_HH_MM
        df24HR_MM
        df12HR_MM
        df24HR_MM_SS
        df12HR_MM_SS
    End Enum

    ''' <summary>
    ''' Implicitly numbered from 0 in declaration order, so pvPDF_1_4 = 4 and pvPDFA_2005 = 14; keep
    ''' the order unchanged.
    ''' </summary>
    Public Enum TPDFVersion
        pvPDF_1_0
        pvPDF_1_1
        pvPDF_1_2
        pvPDF_1_3
        pvPDF_1_4
        pvPDF_1_5
        pvPDF_1_6
        pvPDF_1_7
        pvPDF_1_8
        pvPDF_1_9
        pvPDFX1a_2001
        pvPDFX1a_2003
        pvPDFX3_2002
        pvPDFX3_2003
        pvPDFA_2005
    End Enum

    Public Enum TPageBoundary
        pbArtBox
        pbBleedBox
        pbCropBox
        pbTrimBox
        pbMediaBox
    End Enum

    ''' <summary>
    ''' Page format will only be used to set the following properties:
    ''' PageWidth
    ''' PageHeight
    ''' ArtBox
    ''' BleedBox
    ''' CropBox
    ''' TrimBox
    ''' </summary>
    Public Enum TPageFormat
        pfDIN_A3
        pfDIN_A4
        pfDIN_A5
        pfDIN_B4
        pfDIN_B5
        pfDIN_B6
        pfDIN_C3
        pfDIN_C4
        pfDIN_C5
        pfDIN_C6
        pfDIN_C65
        pfDIN_DL
        pfDIN_E4
        pfDIN_E5
        pfDIN_E6
        pfDIN_E65
        pfDIN_M5
        pfDIN_M65
        pfUS_Legal
        pfUS_Letter
    End Enum

    Public Enum TPageLayout
        plSinglePage
        plOneColumn
        plTwoColumnLeft
        plTwoColumnRight
    End Enum

    Public Enum TPageMode
        pmUseNone
        pmUseOutLines
        pmUseThumbs
        pmFullScreen
    End Enum

    Public Enum TPathFillMode
        fmFillNoClose
        fmStrokeNoClose
        fmFillStrokeNoClose
        fmFill
        fmStroke
        fmFillStroke
        fmFillEvOdd
        fmFillStrokeEvOdd
        fmFillEvOddNoClose
        fmFillStrokeEvOddNoClose
        fmNoFill
    End Enum

    Public Enum TPatternType
        ptColored
        ptUnColored
    End Enum

    Public Enum TPwdType
        ptOpen
        ptOwner
    End Enum

    ''' <summary>
    ''' Bit flags meant to be combined with Or; DynaPdf combines rsAssemble, rsModify,
    ''' rsExlMetadata, rsCopyObj and rsAddObj, which gives &amp;H400 + &amp;H8 + &amp;H1000 +
    ''' &amp;H10 + &amp;H20 = &amp;H1438.
    ''' </summary>
    Public Enum TRestrictions
        rsDenyNothing = &H0 'all rights
        ''' <summary>
        ''' &amp;HF3C is the union of every flag from rsPrint through rsPrintHighRes (&amp;H4 +
        ''' &amp;H8 + &amp;H10 + &amp;H20 + &amp;H100 + &amp;H200 + &amp;H400 + &amp;H800); it does
        ''' not include the &amp;H1000 bit of rsExlMetadata.
        ''' </summary>
        rsDenyAll = &HF3C 'denies all rights
        rsPrint = &H4 'PrintFile (rev 2)
        rsModify = &H8 'ModifyFile (rev 2)
        rsCopyObj = &H10 'ExtractFile (rev 2)
        rsAddObj = &H20 'AddFile (rev 3)/ModifyFile (rev 2)
        rsFillInFormFields = &H100 'FillInFormFields (rev 3)
        rsExtractObj = &H200 'ExtractFile (rev 3)
        rsAssemble = &H400 'AssembleFile (rev 3)
        rsPrintHighRes = &H800 'PrintFile (rev 3)
        rsExlMetadata = &H1000 'ExcludeExtractFile (rev 4)
    End Enum

    Public Enum TRubberStamp
        rsApproved
        rsAsIs
        rsConfidential
        rsDepartmental
        rsDraft
        rsExperimental
        rsExpired
        rsFinal
        rsForComment
        rsForPublicRelease
        rsNotApproved
        rsNotForPublicRelease
        rsSold
        rsTopSecred
    End Enum

    Public Enum TStdPattern
        spHorizontal
        spVertical
        spRDiagonal
        spLDiagonal
        spCross
        spDiaCross
    End Enum

    ''' <summary>
    ''' Bit flags combined with Or; sfXML is 32 Or 4 = 36, so it also carries the sfHTML bit, and a
    ''' test such as (value And sfHTML) &lt;&gt; 0 is true for sfXML as well.
    ''' </summary>
    Public Enum TSubmitFlags
        sfNone = 0
        sfExlude = 1
        sfInclNoValFields = 2
        sfHTML = 4
        sfGetMethod = 8
        sfSubmCoords = 16
        sfXML = 32 Or 4
        sfInclAppSaves = 64
        sfInclAnnots = 128
        sfPDF = 256
        sfCanonicalFormat = 512
        sfExlNonUserAnnots = 1024
        sfExlFKey = 2048
    End Enum

    Public Enum TObjType
        otAction
        otAnnotation
        otBookmark
        otCatalog
        otField
        otPage
        otPageLink
    End Enum

    Public Enum TOrigin
        orDownLeft
        orTopLeft
    End Enum

    Public Enum TTextAlign
        taLeft
        taCenter
        taRight
        taJustify
    End Enum

    Public Enum TTilingType
        ttConstSpacing
        ttNoDistortion
        ttFastConstSpacing
    End Enum

    ''' <summary>
    ''' The bits fall into groups, and DynaPDFInt defines masks for them: AV_DIRECTION_MASK
    ''' (&amp;H18) covers the two direction values and AV_VIEW_PRINT_MASK (&amp;H3E0) covers the
    ''' five view/print box values.
    ''' </summary>
    Public Enum TViewPrefAddVal
        avNone = &H0
        avNonFullScrUseNone = &H1
        avNonFullScrUseOutlines = &H2
        avNonFullScrUseThumbs = &H4
        avDirectionL2R = &H8
        avDirectionR2L = &H10
        avViewPrintArtBox = &H20
        avViewPrintBleedBox = &H40
        avViewPrintCropBox = &H80
        avViewPrintMediaBox = &H100
        avViewPrintTrimBox = &H200
    End Enum

    ''' <summary>
    ''' Each member after vpUseNone is a single distinct bit, so any set of them can be combined
    ''' with Or and tested with And.
    ''' </summary>
    Public Enum TViewerPreference
        vpUseNone = &H0
        vpHideToolBar = &H1
        vpHideMenuBar = &H2
        vpHideWindowUI = &H4
        vpFitWindow = &H8
        vpCenterWindow = &H10
        vpDisplayDocTitle = &H20
        vpNonFullScrPageMode = &H40
        vpDirection = &H80
        vpViewArea = &H100
        vpViewClip = &H200
        vpPrintArea = &H400
        vpPrintClip = &H800
    End Enum

    Private Enum TProgType
        ptImportPage
        ptWritePage
    End Enum

    ''' <summary>
    ''' Delegate signature for a page-break callback; while unmanaged code may still call an
    ''' instance, the managed side must keep a reference to it, because the garbage collector does
    ''' not track native references to delegates.
    ''' </summary>
    Public Delegate Function TOnPageBreakProc( _
        ByVal Data As IntPtr, _
        ByVal LastPosX As Double, _
        ByVal LastPosY As Double, _
        ByVal PageBreak As Integer _
    ) As Integer

    ''' <summary>
    ''' Same rule as TOnPageBreakProc: keep the delegate instance referenced for as long as
    ''' unmanaged code may call it.
    ''' </summary>
    Public Delegate Function TProgress(ByVal Data As IntPtr, _
                                       ByVal ActivePage As Integer) As Integer
End Class
