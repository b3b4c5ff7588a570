Imports System.Data
Imports System.Runtime.InteropServices
Imports Generic.Log
Imports Generic.Log.Server

''' <summary>
''' Wraps one CPDF instance that is configured from app settings; each public method reads one input
''' PDF and writes one new, restricted output file through that instance.
''' </summary>
Public Class DynaPdf
    Private Const KEY_INSERTING_SIGN_FIELD_TOOL_DIRECTORY As String = "InsertingSingFieldToolDirectory"
    Private Const KEY_NAME_FIELD_SIGN As String = "NameFieldSign"
    Private Const KEY_ACTIVAR_LICENCIA_DYNAPDF As String = "ActivarLicenciaDynaPdf"
    Private Const KEY_LICENCIA_DYNAPDF As String = "LicenciaDynaPdf"

    Private m_sInsertingSingFieldToolDirectory As String
    Private m_sNameFieldSign As String

    ''' <summary>
    ''' Declared WithEvents so that m_oCPDF_PDFError below receives the PDFError event of this
    ''' instance.
    ''' </summary>
    Private WithEvents m_oCPDF As ServiceComponents.CPDF

    ReadOnly Property InsertingSingFieldToolDirectory() As String
        Get
            Try
                Return m_sInsertingSingFieldToolDirectory
            Catch oEx As Exception
                Throw oEx
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The CPDF instance is created outside the Try, and the license key is applied only when the
    ''' ActivarLicenciaDynaPdf setting converts to True.
    ''' </summary>
    Public Sub New()
        m_oCPDF = New ServiceComponents.CPDF
        Try
            If CType(System.Configuration.ConfigurationSettings.AppSettings.Get(KEY_ACTIVAR_LICENCIA_DYNAPDF), Boolean) Then
                m_oCPDF.SetLicenseKey(System.Configuration.ConfigurationSettings.AppSettings.Get(KEY_LICENCIA_DYNAPDF))
            End If
            m_sInsertingSingFieldToolDirectory = IOUtils.GetAbsoluteDirectoryFromRelativePathInConfig(KEY_INSERTING_SIGN_FIELD_TOOL_DIRECTORY)
            m_sNameFieldSign = System.Configuration.ConfigurationSettings.AppSettings.Get(KEY_NAME_FIELD_SIGN)
        Catch oEx As Exception
            Throw oEx
        End Try
    End Sub

    Public Sub InsertSignField(ByVal sFile As String, ByVal sFileOutput As String,
                               ByVal sCodigoDocumento As String, ByVal sXmlStampValues As String)
        Try
            Dim jsCode As String
            Dim iSignField As Integer
            Dim oDataSetInsertParameters As DataSet
            Dim fX, fY As Single
            ' The position is taken from the first row of the PositionImage table; when that table
            ' is absent or has no rows, fX and fY stay 0.
            oDataSetInsertParameters = XmlUtils.GetDataSetFromXmlString(sXmlStampValues)
            If oDataSetInsertParameters.Tables("PositionImage") IsNot Nothing AndAlso
               oDataSetInsertParameters.Tables("PositionImage").Rows.Count > 0 Then
                fX = CType(oDataSetInsertParameters.Tables("PositionImage").Rows(0).Item("bgimage_X"), Single)
                fY = CType(oDataSetInsertParameters.Tables("PositionImage").Rows(0).Item("bgimage_Y"), Single)
            End If
            ' The calls run in a fixed sequence: create the output, open the source, set the
            ' import flags and page coordinates, import, edit page 1, add the field and its
            ' action, end the page, then close with encryption.
            m_oCPDF.CreateNewPDFA(sFileOutput)
            m_oCPDF.OpenImportFileA(sFile, CPDF.TPwdType.ptOpen, "")
            m_oCPDF.SetImportFlags(CPDF.TImportFlags.ifImportAll)
            ' Set before importing and creating the field, so the field position is interpreted
            ' top-down.
            m_oCPDF.SetPageCoords(CPDF.TPageCoord.pcTopDown)
            m_oCPDF.ImportPDFFile(1, 1, 1)
            m_oCPDF.EditPage(1)
            ' The field name comes from the NameFieldSign setting, while the script below looks up
            ' "Firma1" by a fixed name, so the script only reaches this field when the setting is
            ' Firma1.
            iSignField = m_oCPDF.CreateSigField(m_sNameFieldSign, -1, fY, fX, 4, 4)
            m_oCPDF.SetFieldBorderWidth(iSignField, 0)
            m_oCPDF.SetFieldFlags(iSignField, CPDF.TFieldFlags.ffPrint, False)
            m_oCPDF.SetFieldFlags(iSignField, CPDF.TFieldFlags.ffNoView, False)
            m_oCPDF.SetFieldColor(iSignField, CPDF.TFieldColor.fcTextColor, DynaPDFInt.TPDFColorSpace.csDeviceRGB, &HFF)
            ' The script hides the field and calls AFSignature_Format; it runs as the field's
            ' format action attached just below.
            jsCode = " var f = this.getField(""Firma1"");" & vbCrLf
            jsCode = jsCode & "f.hidden=true;" & vbCrLf
            jsCode = jsCode & "AFSignature_Format(""ALL"", new Array(""""));" & vbCrLf
            Dim iAction As Integer = m_oCPDF.CreateJSActionA(jsCode)
            m_oCPDF.AddActionToObj(CPDF.TObjType.otField, CPDF.TObjEvent.oeOnFormat, iAction, iSignField)
            m_oCPDF.EndPage()
            ' The second argument is derived from the input path and the document code joined by
            ' one space (for example "C:\in\a.pdf 123"); the restriction flags combine to &H1438
            ' with a 128-bit key.
            m_oCPDF.CloseFileEx("", Utilities.GeneraHash(sFile & " " & sCodigoDocumento),
            CPDF.TKeyLen.kl128bit, CPDF.TRestrictions.rsAssemble Or
            CPDF.TRestrictions.rsModify Or
            CPDF.TRestrictions.rsExlMetadata Or
            CPDF.TRestrictions.rsCopyObj Or
            CPDF.TRestrictions.rsAddObj)
        Catch oEx As Exception
            Throw oEx
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs the same import and close sequence as InsertSignField but adds no field, so the output
    ''' differs from the input only by the re-import and the restrictions set in CloseFileEx.
    ''' </summary>
    Public Sub SecurizaPdf(ByVal sFile As String, ByVal sFileOutput As String, ByVal sCodigo As String)
        Try
            m_oCPDF.CreateNewPDFA(sFileOutput)
            m_oCPDF.OpenImportFileA(sFile, CPDF.TPwdType.ptOpen, "")
            m_oCPDF.SetImportFlags(CPDF.TImportFlags.ifImportAll)
            m_oCPDF.SetPageCoords(CPDF.TPageCoord.pcTopDown)
            m_oCPDF.ImportPDFFile(1, 1, 1)

            m_oCPDF.EditPage(1)

            m_oCPDF.EndPage()
            m_oCPDF.CloseFileEx("", Utilities.GeneraHash(sFile & " " & sCodigo),
            CPDF.TKeyLen.kl128bit, CPDF.TRestrictions.rsAssemble Or
            CPDF.TRestrictions.rsModify Or
            CPDF.TRestrictions.rsExlMetadata Or
            CPDF.TRestrictions.rsCopyObj Or
            CPDF.TRestrictions.rsAddObj)
        Catch oEx As Exception
            Throw oEx
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Logs the description and throws LogSavedException from inside the event, so the error
    ''' reaches whoever raised PDFError; DoBreak is never set.
    ''' </summary>
    Private Sub m_oCPDF_PDFError(ByVal Description As String,
                                  ByVal ErrType As Integer, ByRef DoBreak As Boolean) _
                                  Handles m_oCPDF.PDFError
        LogServer.SaveErrorInLogFile(Description)
        Throw New LogSavedException
    End Sub

    ''' <summary>
    ''' Only drops the reference; any later call on this object throws NullReferenceException,
    ''' because m_oCPDF is Nothing.
    ''' </summary>
    Public Sub Finalizar()
        m_oCPDF = Nothing
    End Sub
End Class
