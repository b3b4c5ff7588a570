''' <summary>
''' Declares the native entry points and interop types used to talk to dynapdf.dll. pdfCopyMem and
''' pdfCopyMem2 bind the same exported function, one marshalling the destination as a String and the
''' other as a Byte array, while pdfStrLenA and pdfStrLenW take a native string pointer and return
''' an Integer. Structures that hold strings or Booleans come in pairs: the plain form uses managed
''' types, and its _I twin uses IntPtr text pointers with explicit length and Unicode fields and
''' Integer flags, so values must be converted field by field between the two. VB structures use
''' sequential layout by default, so the field order of each _I structure fixes its memory layout.
''' The constants at the end define error bits, password error codes, alignment values and
''' view-preference masks.
''' </summary>
Module DynaPDFInt
    Declare Function pdfCopyMem _
            Lib "dynapdf.dll" _
            (ByVal Source As IntPtr, _
             ByVal Dest As String, _
             ByVal sLen As Integer) As Integer
    ''' <summary>
    ''' Alias "pdfCopyMem" points to the same export as pdfCopyMem, so the only difference is how
    ''' Dest is marshalled: as a String there, as a Byte array here.
    ''' </summary>
    Declare Function pdfCopyMem2 _
            Lib "dynapdf.dll" Alias "pdfCopyMem" _
            (ByVal Source As IntPtr, _
             ByVal Dest As Byte(), _
             ByVal sLen As Integer) As Integer
    Declare Function pdfStrLenA _
            Lib "dynapdf.dll" _
            (ByVal AStr As IntPtr) As Integer
    Declare Function pdfStrLenW _
            Lib "dynapdf.dll" _
            (ByVal AStr As IntPtr) As Integer

    Structure TBookmark
        Public Color As Integer
        Public DestPage As Integer
        Public DestPos As TPDFRect
        Public DestType As TDestType
        Public DoOpen As Boolean
        Public Parent As Integer
        Public Style As Integer
        Public Title As String
    End Structure

    ''' <summary>
    ''' DoOpen is an Integer here, where TBookmark uses a Boolean, and Title is a pointer with
    ''' TitleLen and bUnicode describing it, so values are copied across by hand and not assigned as
    ''' a whole.
    ''' </summary>
    Structure TBookmark_I
        Public Color As Integer
        Public DestPage As Integer
        Public DestPos As TPDFRect
        Public DestType As TDestType
        Public DoOpen As Integer
        Public Parent As Integer
        Public Style As Integer
        Public Title As IntPtr
        Public TitleLen As Integer
        Public bUnicode As Integer
    End Structure

    ''' <summary>
    ''' TPDFStack embeds two of these six-Double structures (ctm and tm), so adding or removing a
    ''' field here changes TPDFStack's layout too.
    ''' </summary>
    Structure TCTM
        Public a As Double
        Public b As Double
        Public c As Double
        Public d As Double
        Public x As Double
        Public y As Double
    End Structure

    Enum TDestType
        dtXY_Zoom
        dtFit
        dtFitH_Top
        dtFitV_Left
        dtFit_Rect
        dtFitB
        dtFitBH_Top
        dtFitBV_Left
    End Enum

    Enum TDrawMode
        dmNormal
        dmStroke
        dmFillStroke
        dmInvisible
        dmFillClip
        dmStrokeClip
        dmFillStrokeClip
        dmClipping
    End Enum

    ''' <summary>
    ''' Bit flags; bold and italic together is fsBold Or fsItalic = 3.
    ''' </summary>
    Enum TFStyle
        fsNone = 0
        fsItalic = 1
        fsBold = 2
        fsUnderlined = 4
        fsStriked = 8
    End Enum

    Enum TFieldType
        ftButton
        ftCheckBox
        ftRadioBtn
        ftComboBox
        ftListBox
        ftText
        ftSignature
        ftGroup
    End Enum

    ''' <summary>
    ''' Managed counterpart of TPDFField_I; note that the order differs (BBox comes first here but
    ''' third in the _I form), so values are mapped by name, not by position.
    ''' </summary>
    Structure TPDFField
        Public BBox As TPDFRect
        Public FieldType As TFieldType
        Public Deleted As Boolean
        Public Handle As Integer
        Public FieldName As String
        Public BackCS As TPDFColorSpace
        Public TextCS As TPDFColorSpace
        Public BackColor As Integer
        Public BorderColor As Integer
        Public TextColor As Integer
        Public [Checked] As Boolean
        Public Parent As Integer
        Public KidCount As Integer
        Public FontName As String
        Public FontSize As Double
        Public Value As String
        Public ToolTip As String
    End Structure

    ''' <summary>
    ''' Value and ToolTip are pointers whose UniVal/ValLen and UniToolTip/ToolTipLen fields give
    ''' their encoding and length; FontName has no length field here.
    ''' </summary>
    Structure TPDFField_I
        Public FieldType As Integer
        Public Deleted As Integer
        Public BBox As TPDFRect
        Public Handle As Integer
        Public FieldName As IntPtr
        Public FieldNameLen As Integer
        Public BackCS As Integer
        Public TextCS As Integer
        Public BackColor As Integer
        Public BorderColor As Integer
        Public TextColor As Integer
        Public [Checked] As Integer
        Public Parent As Integer
        Public KidCount As Integer
        Public FontName As IntPtr
        Public FontSize As Double
        Public Value As IntPtr
        Public UniVal As Integer
        Public ValLen As Integer
        Public ToolTip As IntPtr
        Public UniToolTip As Integer
        Public ToolTipLen As Integer
    End Structure

    Enum TNewAlign
        naUnchanged
        naLeft
        naCenter
        naRight
        naJustify
    End Enum

    ''' <summary>
    ''' Implicitly numbered from 0, so csDeviceRGB = 0; DynaPdf passes it with the colour value
    ''' &amp;HFF.
    ''' </summary>
    Enum TPDFColorSpace
        csDeviceRGB
        csDeviceCMYK
        csDeviceGray
    End Enum

    ''' <summary>
    ''' Double fields in the order left, bottom, right, top; TRectL below uses Integer fields in the
    ''' order left, top, right, bottom, so do not copy between them positionally.
    ''' </summary>
    Structure TPDFRect
        Public rLeft As Double
        Public rBottom As Double
        Public rRight As Double
        Public rTop As Double
    End Structure

    ''' <summary>
    ''' Reserved1 to Reserved4 stay in the declaration to keep the structure's size and field
    ''' offsets unchanged.
    ''' </summary>
    Structure TPDFStack
        Public ctm As TCTM
        Public tm As TCTM
        Public X As Double
        Public Y As Double
        Public FontSize As Double
        Public CharSP As Double
        Public WordSP As Double
        Public HScale As Double
        Public TextRise As Double
        Public Leading As Double
        Public LineWidth As Double
        Public DrawMode As Integer
        Public FillCS As Integer
        Public StrokeCS As Integer
        Public FillColor As Integer
        Public StrokeColor As Integer
        Public CurrOffset As Integer
        Public LastOffset As Integer
        Public Text As IntPtr
        Public TextLen As Integer
        Public StackCount As Integer
        Public SourceLen As Integer
        Public BufSize As Integer
        Public Reserved1 As Integer
        Public Reserved2 As Integer
        Public Reserved3 As Integer
        Public Reserved4 As Integer
    End Structure

    Structure TRectL
        Public rLeft As Integer
        Public rTop As Integer
        Public rRight As Integer
        Public rBottom As Integer
    End Structure

#Region "TCPDF"
    ''' <summary>
    ''' Each E_ value is a single, separate bit from &amp;H2000000 up to &amp;H40000000, so an error
    ''' code can be tested against each one with And.
    ''' </summary>
    Public Const E_WARNING As Integer = &H2000000
    Public Const E_SYNTAX_ERROR As Integer = &H4000000
    Public Const E_VALUE_ERROR As Integer = &H8000000
    Public Const E_FONT_ERROR As Integer = &H10000000
    Public Const E_FATAL_ERROR As Integer = &H20000000
    Public Const E_FILE_ERROR As Integer = &H40000000
    ''' <summary>
    ''' These hex literals exceed Integer.MaxValue, so VB reads them as negative Integers; the four
    ''' values are consecutive (…4E down to …4B) and are compared for equality, not tested as bits.
    ''' </summary>
    Public Const ENEED_PWD As Integer = &HBFFFFF4E
    Public Const EWRONG_OPEN_PWD As Integer = &HBFFFFF4D
    Public Const EWRONG_OWNER_PWD As Integer = &HBFFFFF4C
    Public Const EWRONG_PWD As Integer = &HBFFFFF4B
#End Region

#Region "TPDFObject"
    ''' <summary>
    ''' &amp;HFFFFFFF1 evaluates to -15 as an Integer.
    ''' </summary>
    Public Const NO_COLOR As Integer = &HFFFFFFF1
    ''' <summary>
    ''' These numbers do not match TNewAlign, where naCenter = 2 and naRight = 3; here RIGHT is 2
    ''' and CENTER is 3, so the two sets are not interchangeable.
    ''' </summary>
    Public Const NEW_ALIGN_LEFT As Integer = 1
    Public Const NEW_ALIGN_RIGHT As Integer = 2
    Public Const NEW_ALIGN_CENTER As Integer = 3
    Public Const NEW_ALIGN_JUSTIFY As Integer = 4
    Public Const AV_NON_FULL_SRC_MASK As Integer = &H5
    ''' <summary>
    ''' &amp;H18 is avDirectionL2R Or avDirectionR2L, and &amp;H3E0 is the union of the five
    ''' avViewPrint values from &amp;H20 to &amp;H200.
    ''' </summary>
    Public Const AV_DIRECTION_MASK As Integer = &H18
    Public Const AV_VIEW_PRINT_MASK As Integer = &H3E0
#End Region

End Module
