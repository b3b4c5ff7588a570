' Stand-in for the rest of class CPDF, the DynaPDF library's, which no registry serves: only the
' members that DynaPdf.vb calls, doing the PDF work through the served package PDFsharp.
Imports System.Collections.Generic
Imports System.Globalization
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Security

Partial Class CPDF
    Public Enum TImportFlags
        ifImportAll = &HFFFF
    End Enum

    ' Annotation flags of the PDF specification
    Public Enum TFieldFlags
        ffPrint = &H4
        ffNoView = &H20
    End Enum

    Public Enum TFieldColor
        fcTextColor
    End Enum

    Public Enum TObjEvent
        oeOnFormat
    End Enum

    Public Enum TKeyLen
        kl128bit
    End Enum

    Public Event PDFError(ByVal Description As String, ByVal ErrType As Integer, ByRef DoBreak As Boolean)

    Private m_sOutputFile As String
    Private m_oDocument As PdfDocument
    Private m_oImport As PdfDocument
    Private m_iPageCoords As TPageCoord
    Private m_oPage As PdfPage
    ' Handles of the fields and actions created: their index in this list
    Private m_oObjects As New List(Of PdfDictionary)

    ''' <summary>
    ''' There is no licence server here: every key is refused and nothing changes.
    ''' </summary>
    Public Function SetLicenseKey(ByVal sLicenseKey As String) As Integer
        Return 0
    End Function

    Public Function CreateNewPDFA(ByVal sOutputFile As String) As Boolean
        m_sOutputFile = sOutputFile
        m_oDocument = New PdfDocument
        m_oObjects.Clear()
        Return True
    End Function

    Public Function OpenImportFileA(ByVal sFile As String, ByVal iPwdType As TPwdType, ByVal sPassword As String) As Integer
        Try
            m_oImport = PdfReader.Open(sFile, sPassword, PdfDocumentOpenMode.Import)
            Return 0
        Catch ex As Exception
            Return iRaiseError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Pages are always imported whole, as ifImportAll asks
    ''' </summary>
    Public Sub SetImportFlags(ByVal iFlags As TImportFlags)
    End Sub

    Public Sub SetPageCoords(ByVal iPageCoords As TPageCoord)
        m_iPageCoords = iPageCoords
    End Sub

    ''' <returns>Number of pages imported from the import file, from page iDestPage on</returns>
    Public Function ImportPDFFile(ByVal iDestPage As Integer, ByVal dScaleX As Double, ByVal dScaleY As Double) As Integer
        Try
            ' dScaleX and dScaleY are not read, so pages go in at their own size, unlike DynaPDF,
            ' where ImportPDFFile scales the imported pages by them.
            For iPage As Integer = 0 To m_oImport.PageCount - 1
                m_oDocument.InsertPage(iDestPage - 1 + iPage, m_oImport.Pages(iPage))
            Next
            Return m_oImport.PageCount
        Catch ex As Exception
            Return iRaiseError(ex)
        End Try
    End Function

    Public Function EditPage(ByVal iPage As Integer) As Boolean
        Try
            m_oPage = m_oDocument.Pages(iPage - 1)
            Return True
        Catch ex As Exception
            Return iRaiseError(ex) = 0
        End Try
    End Function

    Public Function CreateSigField(ByVal sName As String, ByVal iParent As Integer, ByVal dPosX As Double,
                                   ByVal dPosY As Double, ByVal dWidth As Double, ByVal dHeight As Double) As Integer
        ' iParent is not read, so the field is always added at the top level of /AcroForm /Fields,
        ' unlike DynaPDF, where a parent handle makes the new field a child of that field.
        Dim oField As New PdfDictionary(m_oDocument)
        Dim oAcroForm As PdfDictionary

        Try
            If m_iPageCoords = TPageCoord.pcTopDown Then
                dPosY = m_oPage.Height.Point - dPosY - dHeight
            End If
            m_oDocument.Internals.AddObject(oField)
            oField.Elements.SetName("/Type", "/Annot")
            oField.Elements.SetName("/Subtype", "/Widget")
            oField.Elements.SetName("/FT", "/Sig")
            oField.Elements.SetString("/T", sName)
            oField.Elements.SetRectangle("/Rect", New PdfRectangle(New XRect(dPosX, dPosY, dWidth, dHeight)))
            oField.Elements.SetReference("/P", m_oPage)

            If m_oPage.Elements.GetArray("/Annots") Is Nothing Then
                m_oPage.Elements("/Annots") = New PdfArray(m_oDocument)
            End If
            m_oPage.Elements.GetArray("/Annots").Elements.Add(oField.Reference)

            oAcroForm = m_oDocument.Internals.Catalog.Elements.GetDictionary("/AcroForm")
            If oAcroForm Is Nothing Then
                oAcroForm = New PdfDictionary(m_oDocument)
                oAcroForm.Elements("/Fields") = New PdfArray(m_oDocument)
                m_oDocument.Internals.Catalog.Elements("/AcroForm") = oAcroForm
            End If
            oAcroForm.Elements.GetArray("/Fields").Elements.Add(oField.Reference)

            m_oObjects.Add(oField)
            Return m_oObjects.Count - 1
        Catch ex As Exception
            Return iRaiseError(ex)
        End Try
    End Function

    Public Function SetFieldBorderWidth(ByVal iField As Integer, ByVal dWidth As Double) As Boolean
        Dim oBorderStyle As New PdfDictionary(m_oDocument)

        oBorderStyle.Elements.SetReal("/W", dWidth)
        m_oObjects(iField).Elements("/BS") = oBorderStyle
        Return True
    End Function

    ''' <param name="bReset">True replaces the flags of the field; False adds them</param>
    Public Function SetFieldFlags(ByVal iField As Integer, ByVal iFlags As TFieldFlags, ByVal bReset As Boolean) As Boolean
        Dim oField As PdfDictionary = m_oObjects(iField)

        If bReset Then
            oField.Elements.SetInteger("/F", iFlags)
        Else
            oField.Elements.SetInteger("/F", oField.Elements.GetInteger("/F") Or iFlags)
        End If
        Return True
    End Function

    ''' <param name="iColor">RGB value as the RGB function builds it: red in the low byte</param>
    Public Function SetFieldColor(ByVal iField As Integer, ByVal iColorType As TFieldColor,
                                  ByVal iColorSpace As DynaPDFInt.TPDFColorSpace, ByVal iColor As Integer) As Boolean
        ' iColorType and iColorSpace are not read, so the value is always taken as RGB and written
        ' as the text colour in /DA, unlike DynaPDF, where they choose which colour of the field
        ' is set and how the value is read.
        Dim sColor As String = String.Format(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} {2:0.###} rg",
                                             (iColor And &HFF) / 255, ((iColor >> 8) And &HFF) / 255, ((iColor >> 16) And &HFF) / 255)

        m_oObjects(iField).Elements.SetString("/DA", "/Helv 0 Tf " & sColor)
        Return True
    End Function

    Public Function CreateJSActionA(ByVal sScript As String) As Integer
        Dim oAction As New PdfDictionary(m_oDocument)

        m_oDocument.Internals.AddObject(oAction)
        oAction.Elements.SetName("/Type", "/Action")
        oAction.Elements.SetName("/S", "/JavaScript")
        oAction.Elements.SetString("/JS", sScript)
        m_oObjects.Add(oAction)
        Return m_oObjects.Count - 1
    End Function

    ''' <summary>
    ''' Adds the action to the additional actions (/AA) of the object, under the key of the event
    ''' </summary>
    Public Function AddActionToObj(ByVal iObjType As TObjType, ByVal iEvent As TObjEvent,
                                   ByVal iAction As Integer, ByVal iObject As Integer) As Integer
        Dim oActions As New PdfDictionary(m_oDocument)

        ' iObjType and iEvent are not read: the action always goes under /F, the format key, and
        ' the new /AA dictionary replaces any earlier one on the object, whereas DynaPDF takes the
        ' key from the event and the object kind from iObjType.
        oActions.Elements.SetReference("/F", m_oObjects(iAction))
        m_oObjects(iObject).Elements("/AA") = oActions
        Return 0
    End Function

    Public Function EndPage() As Boolean
        m_oPage = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Writes the output file encrypted with the passwords, a 128 bit key, and the rights that
    ''' iRestrictions denies
    ''' </summary>
    Public Function CloseFileEx(ByVal sOpenPassword As String, ByVal sOwnerPassword As String,
                                ByVal iKeyLen As TKeyLen, ByVal iRestrictions As TRestrictions) As Boolean
        Try
            With m_oDocument.SecuritySettings
                .UserPassword = sOpenPassword
                .OwnerPassword = sOwnerPassword
                .PermitPrint = (iRestrictions And TRestrictions.rsPrint) = 0
                .PermitModifyDocument = (iRestrictions And TRestrictions.rsModify) = 0
                .PermitExtractContent = (iRestrictions And TRestrictions.rsCopyObj) = 0
                .PermitAnnotations = (iRestrictions And TRestrictions.rsAddObj) = 0
                .PermitFormsFill = (iRestrictions And TRestrictions.rsFillInFormFields) = 0
                .PermitAssembleDocument = (iRestrictions And TRestrictions.rsAssemble) = 0
                .PermitFullQualityPrint = (iRestrictions And TRestrictions.rsPrintHighRes) = 0
            End With
            m_oDocument.SecurityHandler.SetEncryption(PdfDefaultEncryption.V2With128Bits)
            m_oDocument.Save(m_sOutputFile)
            m_oImport.Close()
            Return True
        Catch ex As Exception
            Return iRaiseError(ex) = 0
        End Try
    End Function

    Private Function iRaiseError(ByVal oEx As Exception) As Integer
        Dim bBreak As Boolean = True

        RaiseEvent PDFError(oEx.Message, DynaPDFInt.E_FATAL_ERROR, bBreak)
        Return -1
    End Function
End Class
