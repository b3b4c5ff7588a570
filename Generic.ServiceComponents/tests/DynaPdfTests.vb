Imports System.Configuration
Imports System.IO
Imports Generic.Log
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports Xunit

Public Class DynaPdfTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so every fact gets its own input
    ''' file under the temp folder. The output sits beside it with ".out.pdf" appended.
    ''' </summary>
    Private ReadOnly m_sInput As String = Path.Combine(Path.GetTempPath(), "in" & Guid.NewGuid().ToString("N") & ".pdf")
    Private ReadOnly m_sOutput As String = m_sInput & ".out.pdf"

    ''' <summary>
    ''' Every fact starts from a blank one-page PDF written with PdfSharp. That is the input the
    ''' DynaPdf calls read.
    ''' </summary>
    Public Sub New()
        Using oDocument As New PdfDocument
            oDocument.AddPage()
            oDocument.Save(m_sInput)
        End Using
    End Sub

    ''' <summary>
    ''' Checks what the output grants without a password, then opens it with the owner password
    ''' </summary>
    Private Function oOpenOutput(ByVal sCode As String) As PdfDocument
        ' The first open passes no password, so it only succeeds if the output can be opened
        ' without a user password. While it is open, it checks a 128-bit key and that printing and
        ' form filling are the only permissions granted.
        Using oDocument As PdfDocument = PdfReader.Open(m_sOutput, PdfDocumentOpenMode.Import)
            Assert.Equal(1, oDocument.PageCount)
            Assert.Equal(128, oDocument.SecurityHandler.Elements.GetInteger("/Length"))
            With oDocument.SecuritySettings
                Assert.Equal({True, False, False, False, False, True},
                             {.PermitPrint, .PermitModifyDocument, .PermitExtractContent, .PermitAnnotations, .PermitAssembleDocument, .PermitFormsFill})
            End With
        End Using
        ' The owner password is GeneraHash of the input path, a space and the document code. If
        ' DynaPdf derives its password any other way, this open fails.
        Return PdfReader.Open(m_sOutput, Utilities.GeneraHash(m_sInput & " " & sCode), PdfDocumentOpenMode.Modify)
    End Function

    <Fact>
    Public Sub InsertSignFieldAddsTheFieldAndSecuresTheOutput()
        ' The positions travel as the XML of a DataSet with one table "PositionImage", whose
        ' bgimage_X and bgimage_Y columns hold strings, here X 100 and Y 200.
        Dim oPositions As New DataSet
        oPositions.Tables.Add("PositionImage")
        oPositions.Tables(0).Columns.Add("bgimage_X")
        oPositions.Tables(0).Columns.Add("bgimage_Y")
        oPositions.Tables(0).Rows.Add("100", "200")

        Call New DynaPdf().InsertSignField(m_sInput, m_sOutput, "doc-1", XmlUtils.GetXmlDataAndSchemaFromDataset(oPositions))

        Using oDocument As PdfDocument = oOpenOutput("doc-1")
            Dim oField As PdfDictionary = oDocument.AcroForm.Fields(ConfigurationManager.AppSettings("NameFieldSign"))
            ' The expected rectangle is x 200, y 738, 4 by 4. These numbers pin how
            ' InsertSignField turns bgimage_X and bgimage_Y into page coordinates, so changing
            ' that mapping breaks this assert.
            Assert.Equal(New PdfRectangle(New PdfSharp.Drawing.XRect(200, 738, 4, 4)), oField.Elements.GetRectangle("/Rect"))
            ' A border width of 0 leaves the field with no visible border.
            Assert.Equal(0, oField.Elements.GetDictionary("/BS").Elements.GetInteger("/W"))
            ' Print and NoView, the annotation flags 4 and 32 of the PDF specification
            Assert.Equal(36, oField.Elements.GetInteger("/F"))
            ' In PDF content syntax, "1 0 0 rg" sets the fill colour to pure red. The field's
            ' default appearance must end with it.
            Assert.EndsWith(" 1 0 0 rg", oField.Elements.GetString("/DA"))
            ' The field is looked up through the NameFieldSign setting, but the format action's
            ' JavaScript must refer to the field "Firma1" by that literal name.
            Assert.Contains("this.getField(""Firma1"")", oField.Elements.GetDictionary("/AA").Elements.GetDictionary("/F").Elements.GetString("/JS"))
        End Using
    End Sub

    <Fact>
    Public Sub SecurizaPdfSecuresTheOutputWithoutFields()
        Call New DynaPdf().SecurizaPdf(m_sInput, m_sOutput, "doc-2")

        Using oDocument As PdfDocument = oOpenOutput("doc-2")
            ' When no field is inserted, the catalog must not gain an AcroForm dictionary at all.
            Assert.Null(oDocument.Internals.Catalog.Elements.GetDictionary("/AcroForm"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingInputEndsInLogSavedException()
        ' A missing input must surface as LogSavedException, not as the file error underneath it.
        Assert.Throws(Of LogSavedException)(Sub() Call New DynaPdf().SecurizaPdf(m_sInput & ".none", m_sOutput, "doc-3"))
    End Sub
End Class
