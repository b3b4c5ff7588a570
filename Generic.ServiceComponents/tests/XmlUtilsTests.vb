Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports Xunit

Public Class XmlUtilsTests
    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so each test writes into its own folder under
    ''' the temp path.
    ''' </summary>
    Private ReadOnly m_sRoot As String = Path.Combine(Path.GetTempPath(), "xml" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The schema allows one element item in its target namespace, with one child n of type xs:int;
    ''' elementFormDefault qualified means n must be in that namespace too, which the default xmlns
    ''' on item gives it.
    ''' </summary>
    Private Const XSD As String = "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema"" targetNamespace=""http://tempuri.org/XmlUtilsTests.xsd"" elementFormDefault=""qualified"">" &
                                  "<xs:element name=""item""><xs:complexType><xs:sequence>" &
                                  "<xs:element name=""n"" type=""xs:int""/></xs:sequence></xs:complexType></xs:element></xs:schema>"
    ''' <summary>
    ''' The stylesheet copies item/n into an out element, and its parameter p falls back to the
    ''' string none when the caller passes no value; item/n has no namespace, so it matches item.xml
    ''' but not valid.xml.
    ''' </summary>
    Private Const XSL As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:param name=""p"" select=""'none'""/>" &
                                  "<xsl:template match=""/""><out n=""{item/n}"" p=""{$p}""/></xsl:template></xsl:stylesheet>"

    Public Sub New()
        Directory.CreateDirectory(m_sRoot)
    End Sub

    ''' <summary>
    ''' Writes the file into the test's folder and returns its full path for the calls that take
    ''' file names.
    ''' </summary>
    Private Function sWrite(ByVal sName As String, ByVal sContent As String) As String
        File.WriteAllText(Path.Combine(m_sRoot, sName), sContent)
        Return Path.Combine(m_sRoot, sName)
    End Function

    ''' <summary>
    ''' One row whose Name is DBNull, so every builder shows how it renders a null.
    ''' </summary>
    Private Function oTable() As DataTable
        Dim oItems As New DataTable("Items")
        oItems.Columns.Add("Id")
        oItems.Columns.Add("Name")
        oItems.Rows.Add("1", DBNull.Value)
        Return oItems
    End Function

    <Fact>
    Public Sub TablesAndRowsBecomeXml()
        Dim oItems As DataTable = oTable()

        ' By default the root takes the table name and each row becomes a Record element; the null
        ' Name comes out empty, as an element with False and as an attribute with True.
        Assert.Equal("<Items><Record><Id>1</Id><Name></Name></Record></Items>", XmlUtils.GetXMLFromDataTable(oItems, False))
        Assert.Equal("<Items><Record Id=""1"" Name="""" /></Items>", XmlUtils.GetXMLFromDataTable(oItems, True))
        ' For a single row there is no Record level: the columns sit directly under an element
        ' named after the table, or after the third argument when one is given.
        Assert.Equal("<Items><Id>1</Id><Name></Name></Items>", XmlUtils.GetXMLFromDataRow(oItems.Rows(0), False))
        Assert.Equal("<Item Id=""1"" Name="""" />", XmlUtils.GetXMLFromDataRow(oItems.Rows(0), True, "Item"))
    End Sub

    <Fact>
    Public Sub XmlBuildersFollowTheirFlags()
        Dim oItems As DataTable = oTable()
        Dim oEmpty As DataTable = oTable().Clone()

        ' The third argument True drops the Record level, leaving the columns directly under the
        ' root named List.
        Assert.Equal("<List><Id>1</Id><Name></Name></List>", XmlUtils.GetXMLFromDataTable(oItems, False, True, "List"))
        Assert.Equal("<List><Record><Id>1</Id><Name></Name></Record></List>", XmlUtils.GetXMLFromDataTable(oItems, False, False, "List"))
        Assert.Equal("<List><Row Id=""1"" Name="""" /></List>", XmlUtils.GetXMLFromDataTable(oItems, True, False, "List", "Row"))
        ' With an encoding, a declaration is put in front, and the last flag True writes a null as
        ' the text <NULL>, which appears escaped.
        Assert.Equal("<?xml version=""1.0"" encoding=""utf-8""?><List><Row><Id>1</Id><Name>&lt;NULL&gt;</Name></Row></List>",
                     XmlUtils.GetXMLFromDataTable(oItems, False, False, "List", "Row", XmlUtils.XMLCharEncoding.UTF8, True))
        ' The third argument True marks the null Name with <NULL> in the attribute as well.
        Assert.Equal("<Items Id=""1"" Name=""&lt;NULL&gt;"" />", XmlUtils.GetXMLFromDataRow(oItems.Rows(0), True, True))
        ' Clone copies the columns but no rows, yet the result still holds one Record with an
        ' empty element for each column.
        Assert.Equal("<Items><Record><Id /><Name /></Record></Items>", XmlUtils.GetXMLFromDataTable(oEmpty, False))
        ' A missing table gives Nothing back instead of an exception.
        Assert.Null(XmlUtils.GetXMLFromDataTable(Nothing, False))
    End Sub

    <Fact>
    Public Sub XmlIsValidatedAndTransformed()
        Dim sXsd As String = sWrite("item.xsd", XSD)
        Dim sValid As String = sWrite("valid.xml", "<item xmlns=""http://tempuri.org/XmlUtilsTests.xsd""><n>5</n></item>")
        Dim sXml As String = sWrite("item.xml", "<?xml version=""1.0""?><item><n>5</n></item>")
        Dim oArguments As New XsltArgumentList
        oArguments.AddParam("p", "", "given")

        ' Without a namespace the schema's is http://tempuri.org/ and its file name; here a name in the current folder
        File.Copy(sXsd, "XmlUtilsTests.xsd", True)
        ' With no namespace given, the schema name becomes part of the namespace, so
        ' XmlUtilsTests.xsd resolves to the document's namespace and is read from the current
        ' folder it was copied into.
        Assert.True(XmlUtils.ValidateXML(sValid, "XmlUtilsTests.xsd"))
        Assert.True(XmlUtils.ValidateXML(sValid, sXsd, "http://tempuri.org/XmlUtilsTests.xsd"))
        ' An invalid value throws XmlSchemaException instead of making ValidateXML return False.
        Assert.Throws(Of Schema.XmlSchemaException)(Function() XmlUtils.ValidateXML(sWrite("bad.xml", "<item xmlns=""http://tempuri.org/XmlUtilsTests.xsd""><n>five</n></item>"), sXsd, "http://tempuri.org/XmlUtilsTests.xsd"))
        ' The second argument False means the first is XML text, and the fourth False means the
        ' stylesheet is text; p is not passed, so its default none appears. EndsWith allows for a
        ' declaration in front.
        Assert.EndsWith("<out n=""5"" p=""none"" />", XmlUtils.XSLTransformation("<?xml version=""1.0""?><item><n>5</n></item>", False, XSL, False))
        ' Both flags True mean file paths, and the argument list sets p to given.
        Assert.EndsWith("<out n=""5"" p=""given"" />", XmlUtils.XSLTransformation(sXml, True, sWrite("item.xsl", XSL), True, oArguments))
        Assert.EndsWith("<out n=""5"" p=""none"" />", XmlUtils.XSLFOTransformation(sXml, True, XSL, False))
        ' This overload writes the result to the named file instead of returning it.
        XmlUtils.XSLTransformation(sXml, True, XSL, False, Path.Combine(m_sRoot, "out.xml"))
        Assert.EndsWith("<out n=""5"" p=""none"" />", File.ReadAllText(Path.Combine(m_sRoot, "out.xml")))
    End Sub

    <Fact>
    Public Sub DataSetsTravelAsXmlAndMerge()
        Dim oSet As New DataSet
        oSet.Tables.Add(oTable())

        ' The string carries the rows together with the schema, which GetDataSetFromXmlString uses
        ' to rebuild the table.
        Dim sXml As String = XmlUtils.GetXmlDataAndSchemaFromDataset(oSet)

        ' Id reads back as the string 1, because the columns were added without a type.
        Assert.Equal("1", XmlUtils.GetDataSetFromXmlString(sXml).Tables("Items").Rows(0)("Id"))
        Assert.True(XmlUtils.XmlDataAndSchemaHasRows(sXml))
        ' XML with no data set rows in it gives False.
        Assert.False(XmlUtils.XmlDataAndSchemaHasRows("<Other />"))
        ' Plain XML without a schema still becomes a data set, with the table and column inferred
        ' from the elements.
        Assert.Equal("a", XmlUtils.xmlToDataSet("<NewDataSet><Items><Name>a</Name></Items></NewDataSet>").Tables("Items").Rows(0)("Name"))
        ' The rows of the second argument come first in the result, and the wrapper element x
        ' around the first argument's data set is dropped.
        Assert.Equal("<NewDataSet><Items><Id>0</Id></Items><Items><Id>1</Id></Items></NewDataSet>",
                     XmlUtils.MergeXmlDataAndSchema("<x><NewDataSet><Items><Id>1</Id></Items></NewDataSet></x>", "<NewDataSet><Items><Id>0</Id></Items></NewDataSet>"))
    End Sub

    ''' <summary>
    ''' Runs an edit of ConfigEditor, the tests' own program, with sFolder as its current folder
    ''' </summary>
    Private Function sEdit(ByVal sFolder As String, ByVal sArguments As String) As String
        ' Starts the ConfigEditor assembly under mono, taking the assembly's file path from its
        ' CodeBase URI; only standard output is redirected, for the answer.
        Dim oInfo As New ProcessStartInfo("mono", """" & New Uri(GetType(ConfigEditor).Assembly.CodeBase).LocalPath & """ " & sArguments) With
            {.WorkingDirectory = sFolder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(oInfo)
            ' ReadToEnd returns once the program closes its output, so the whole answer is read
            ' before the process is disposed; Trim removes the trailing newline.
            Return oProcess.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    <Fact>
    Public Sub ConfigFilesAreEdited()
        ' The config is named after the ConfigEditor assembly file plus .config and placed in
        ' m_sRoot, the folder that sEdit makes current.
        Dim sConfig As String = sWrite(Path.GetFileName(New Uri(GetType(ConfigEditor).Assembly.CodeBase).LocalPath) & ".config",
                                       "<configuration><appSettings><add key=""a"" value=""1"" /><add key=""b"" value=""2"" /></appSettings>" &
                                       "<Databases><Database Name=""main"" ConnectionString=""old"" /></Databases></configuration>")

        ' Setting existing and new keys, and existing and new databases, all answer True, as does
        ' removing b; only removing a key that is not there answers False.
        Assert.Equal("True True True True True False", String.Join(" ", {sEdit(m_sRoot, "SetValueAppSettings a 10"), sEdit(m_sRoot, "SetValueAppSettings c 3"),
                                                                    sEdit(m_sRoot, "SetValueDatabase main new"), sEdit(m_sRoot, "SetValueDatabase other x"), sEdit(m_sRoot, "removeElement b"),
                                                                    sEdit(m_sRoot, "removeElement none")}))
        ' Overwrites a, which the editor already set to 10, and appends the new key d.
        XmlUtils.WriteSettingInFileXml(sConfig, "a", "11")
        XmlUtils.WriteSettingInFileXml(sConfig, "d", "4")

        Dim oConfig As XmlDocument = XmlUtils.LoadXML(sConfig, True)
        ' a, c and d in that order: new keys go at the end, and b is gone.
        Assert.Equal({"a=11", "c=3", "d=4"}, oConfig.SelectNodes("//appSettings/add").Cast(Of XmlElement)().Select(Function(oAdd) oAdd.GetAttribute("key") & "=" & oAdd.GetAttribute("value")))
        ' other=x shows that SetValueDatabase adds a Database element for a name it does not find.
        Assert.Equal({"main=new", "other=x"}, oConfig.SelectNodes("//Databases/Database").Cast(Of XmlElement)().Select(Function(oDb) oDb.GetAttribute("Name") & "=" & oDb.GetAttribute("ConnectionString")))
        File.WriteAllText(sConfig, "<configuration />")
        ' With no Databases element the editor fails, and its output names
        ' InvalidOperationException.
        Assert.Contains("InvalidOperationException", sEdit(m_sRoot, "SetValueDatabase main new"))
    End Sub
End Class
