Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Configuration
Imports System.Reflection
Imports System.Security.Policy
Imports System.Xml.Xsl
Imports System.Xml.XPath

''' <summary>
''' Shared helpers for turning DataTables, DataRows and DataSets into XML, running XSL transforms,
''' validating against XSD, and editing the entry assembly's config file. All members except
''' removeElement are Shared.
''' </summary>
Public Class XmlUtils
    Inherits AppSettingsReader
    ''' <summary>
    ''' Set by every loadConfigDoc call and used as the save path afterwards, so a save always goes
    ''' to the file loaded last by the same thread.
    ''' </summary>
    <ThreadStatic> Private Shared docName As String
    ''' <summary>
    ''' Holds the section node found by the most recent config call. It is class-level, one for
    ''' each thread.
    ''' </summary>
    <ThreadStatic> Private Shared node As XmlNode
    Private Shared _configType As Integer

    ' Defines the available values for the character set of the XML-Encoding attribute
    Public Enum XMLCharEncoding
        ''' <summary>
        ''' Values are Windows code-page numbers passed to Encoding.GetEncoding. Zero is the
        ''' exception and means no XML declaration at all.
        ''' </summary>
        DEFAULT_ENCODING = 0
        UTF7 = 65000
        UTF8 = 65001
        UTF16LE = 1200
        WINDOWS_1252 = 1252
        ASCII = 20127
        ISO_8859_1 = 28591
        ISO_8859_2 = 28592
    End Enum

#Region " Represent DataTables/DataRows as XML nodes "


    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' DataTable as values
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default, FALSE
    Public Overloads Shared Function GetXMLFromDataTable(ByVal oTabla As DataTable, _
    ByVal bAttributes As Boolean) As String
        Dim sNewRecordNode, sTableNode As String

        Try
            ' 1st get the values
            If oTabla IsNot Nothing Then
                ' A Nothing table skips everything, and the function returns Nothing. Records are
                ' always named "Record" in this overload.
                sTableNode = oTabla.TableName
                sNewRecordNode = "Record"

                If bAttributes Then
                    GetXMLFromDataTable = sBuildXMLAttributes(oTabla, False, sTableNode, sNewRecordNode, _
                        sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                Else
                    GetXMLFromDataTable = sBuildXMLNodes(oTabla, False, sTableNode, sNewRecordNode, _
                        sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' DataTable as values
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default, FALSE
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    Public Overloads Shared Function GetXMLFromDataTable(ByVal oTabla As DataTable, _
    ByVal bAttributes As Boolean, ByVal bSingleRecord As Boolean) As String
        Dim sNewRecordNode, sTableNode As String

        Try
            ' 1st get the values
            If oTabla IsNot Nothing Then
                sTableNode = oTabla.TableName
                sNewRecordNode = "Record"

                If bAttributes Then
                    GetXMLFromDataTable = sBuildXMLAttributes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                Else
                    GetXMLFromDataTable = sBuildXMLNodes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' DataTable as values
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default, FALSE
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    ' sRootNodeName: Name of the root node. By default, DataTable's Name
    Public Overloads Shared Function GetXMLFromDataTable(ByVal oTabla As DataTable, _
    ByVal bAttributes As Boolean, ByVal bSingleRecord As Boolean, ByVal sRootNodeName As String) As String
        Dim sNewRecordNode, sTableNode As String

        Try
            ' 1st get the values
            If oTabla IsNot Nothing Then
                If sRootNodeName = "" Then
                    sTableNode = oTabla.TableName
                Else
                    sTableNode = sRootNodeName
                End If

                ' Nothing compares equal to "" in VB, so a Nothing root name also falls back to
                ' the table name. This overload has no record name: records are "Record".
                sNewRecordNode = "Record"

                If bAttributes Then
                    GetXMLFromDataTable = sBuildXMLAttributes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                Else
                    GetXMLFromDataTable = sBuildXMLNodes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' DataTable as values
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default, FALSE
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    ' sRootNodeName: Name of the root node. By default, DataTable's Name
    ' sChildNodeName: Name of Elements/Nodes for each DataRow. By default, is "Record"
    Public Overloads Shared Function GetXMLFromDataTable(ByVal oTabla As DataTable, _
    ByVal bAttributes As Boolean, ByVal bSingleRecord As Boolean, ByVal sRootNodeName As String, _
    ByVal sChildNodeName As String) As String
        Dim sNewRecordNode, sTableNode As String

        Try
            ' 1st get the values
            If oTabla IsNot Nothing Then
                If sRootNodeName = "" Then
                    sTableNode = oTabla.TableName
                Else
                    sTableNode = sRootNodeName
                End If

                ' sChildNodeName is used only when sRootNodeName is given. With an empty root
                ' name, both the table name and "Record" are forced.
                If sRootNodeName = "" Then
                    sNewRecordNode = "Record"
                Else
                    sNewRecordNode = sChildNodeName
                End If

                If bAttributes Then
                    GetXMLFromDataTable = sBuildXMLAttributes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                Else
                    GetXMLFromDataTable = sBuildXMLNodes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' DataTable as values
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default, FALSE
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    ' sRootNodeName: Name of the root node. By default, DataTable's Name
    ' sChildNodeName: Name of Elements/Nodes for each DataRow. By default, is "Record"
    ' iEncoding: Character set used for the XMl-Encoding attribute in the root node. By default, none attribute is used
    Public Overloads Shared Function GetXMLFromDataTable(ByVal oTabla As DataTable, _
    ByVal bAttributes As Boolean, ByVal bSingleRecord As Boolean, ByVal sRootNodeName As String, _
    ByVal sChildNodeName As String, ByVal iEncoding As XMLCharEncoding) As String
        Dim sNewRecordNode, sTableNode As String

        Try
            ' 1st get the values
            If oTabla IsNot Nothing Then
                If sRootNodeName = "" Then
                    sTableNode = oTabla.TableName
                Else
                    sTableNode = sRootNodeName
                End If

                If sRootNodeName = "" Then
                    sNewRecordNode = "Record"
                Else
                    sNewRecordNode = sChildNodeName
                End If

                If bAttributes Then
                    GetXMLFromDataTable = sBuildXMLAttributes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(iEncoding), False)
                Else
                    GetXMLFromDataTable = sBuildXMLNodes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(iEncoding), False)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' DataTable as values
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default, FALSE
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    ' sRootNodeName: Name of the root node. By default, DataTable's Name
    ' sChildNodeName: Name of Elements/Nodes for each DataRow. By default, is "Record"
    ' bShowNullString: If TRUE, explitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function GetXMLFromDataTable(ByVal oTabla As DataTable, _
    ByVal bAttributes As Boolean, ByVal bSingleRecord As Boolean, ByVal sRootNodeName As String, _
    ByVal sChildNodeName As String, ByVal iEncoding As XMLCharEncoding, ByVal bShowNullString As Boolean) As String
        Dim sNewRecordNode, sTableNode As String

        Try
            ' 1st get the values
            If oTabla IsNot Nothing Then
                If sRootNodeName = "" Then
                    sTableNode = oTabla.TableName
                Else
                    sTableNode = sRootNodeName
                End If

                If sRootNodeName = "" Then
                    sNewRecordNode = "Record"
                Else
                    sNewRecordNode = sChildNodeName
                End If

                If bAttributes Then
                    GetXMLFromDataTable = sBuildXMLAttributes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(iEncoding), bShowNullString)
                Else
                    GetXMLFromDataTable = sBuildXMLNodes(oTabla, bSingleRecord, sTableNode, sNewRecordNode, _
                                           sGetEncoding(iEncoding), bShowNullString)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataRow
    '
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean) As String
        Dim sTableNode As String

        Try
            ' A Nothing row skips everything, and the function returns Nothing. The row's columns
            ' sit directly under the root, with no record element.
            If dRow IsNot Nothing Then
                sTableNode = dRow.Table.TableName

                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataRow
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' sNodeName: Name for the NODE name
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal sNodeName As String) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                ' An empty or Nothing sNodeName falls back to the row's table name. An empty table
                ' name then fails when the root is parsed.
                If sNodeName = "" Then
                    sTableNode = dRow.Table.TableName
                Else
                    sTableNode = sNodeName
                End If


                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), False)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Returns a string with the XML node(s) representation of a DataRow
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' iEncoding: Character set used for the XMl-Encoding attribute in the root node. By default, none attribute is used
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal iEncoding As XMLCharEncoding) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                sTableNode = dRow.Table.TableName

                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, sGetEncoding(iEncoding), False)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, sGetEncoding(iEncoding), False)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' bShowNullString: If TRUE, explitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal bShowNullString As Boolean) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                sTableNode = dRow.Table.TableName

                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, _
                                            sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), bShowNullString)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, _
                                            sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), bShowNullString)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' iEncoding: Character set used for the XMl-Encoding attribute in the root node. By default, none attribute is used
    ' bShowNullString: If TRUE, explitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal iEncoding As XMLCharEncoding, ByVal bShowNullString As Boolean) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                sTableNode = dRow.Table.TableName

                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, _
                                            sGetEncoding(iEncoding), bShowNullString)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, _
                                            sGetEncoding(iEncoding), bShowNullString)
                End If

            End If
        Catch ex As Exception
            Throw ex
        End Try


    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' sNodeName: Name for the NODE name
    ' bShowNullString: If TRUE, explitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal sNodeName As String, ByVal bShowNullString As Boolean) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                If sNodeName = "" Then
                    sTableNode = dRow.Table.TableName
                Else
                    sTableNode = sNodeName
                End If


                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), bShowNullString)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, _
                                           sGetEncoding(XMLCharEncoding.DEFAULT_ENCODING), bShowNullString)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Returns a string with the XML node(s) representation of a DataRow
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' sNodeName: Name for the NODE name
    ' iEncoding: Character set used for the XMl-Encoding attribute in the root node. By default, none attribute is used
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal sNodeName As String, ByVal iEncoding As XMLCharEncoding) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                If sNodeName = "" Then
                    sTableNode = dRow.Table.TableName
                Else
                    sTableNode = sNodeName
                End If

                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, sGetEncoding(iEncoding), False)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, sGetEncoding(iEncoding), False)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try


    End Function

    ' Returns a string with the XML node(s) representation of a DataTable
    '
    ' dRow As value
    ' bAttributes : if TRUE, creates attributes for each value, in addition to nodes. By default uses FALSE
    ' sNodeName: Name for the NODE name
    ' iEncoding: Character set used for the XMl-Encoding attribute in the root node. By default, none attribute is used
    ' bShowNullString: If TRUE, explitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function GetXMLFromDataRow(ByVal dRow As DataRow, _
    ByVal bAttributes As Boolean, ByVal sNodeName As String, _
    ByVal iEncoding As XMLCharEncoding, ByVal bShowNullString As Boolean) As String
        Dim sTableNode As String

        Try
            If dRow IsNot Nothing Then
                If sNodeName = "" Then
                    sTableNode = dRow.Table.TableName
                Else
                    sTableNode = sNodeName
                End If

                If bAttributes Then
                    GetXMLFromDataRow = sBuildXMLAttributes(dRow, sTableNode, _
                                           sGetEncoding(iEncoding), bShowNullString)
                Else
                    GetXMLFromDataRow = sBuildXMLNodes(dRow, sTableNode, _
                                           sGetEncoding(iEncoding), bShowNullString)
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function


#End Region

#Region " XML files handling "


    ' Validates an XML file against its XML schema. Returns boolean result
    '
    ' sXmlPath : XML file
    ' sSchemaPath : XSD File
    ' sSchemaNameSpace: Namespace used for the validation. Equals to http://tempuri.org/<the XML's filename>
    '                  by default
    Public Overloads Shared Function ValidateXML(ByVal sXmlPath As String, _
    ByVal sSchemaPath As String, ByVal sSchemaNameSpace As String) As Boolean
        ' Every path that clears bResult also rethrows. In practice this returns True or throws.
        Dim bResult As Boolean = True
        Dim xrValidator As XmlValidatingReader
        Dim xmlReader As XmlTextReader

        ' 1st load the XML file
        Try
            xmlReader = New XmlTextReader(sXmlPath)
        Catch ex As Exception
            bResult = False
            Throw ex
        End Try

        If bResult Then
            ' 2nd validate it with its XSD (returned in bResult)
            xrValidator = GetXMLValidatingReader(xmlReader, sSchemaPath, bResult, sSchemaNameSpace)

            If bResult Then
                Try
                    ' Validation happens only as the reader advances, so the whole document must
                    ' be read. No ValidationEventHandler is attached, so the first schema error is
                    ' thrown from Read.
                    While xrValidator.Read
                    End While

                Catch ex As Exception
                    bResult = False
                    Throw ex
                Finally
                    xmlReader.Close()
                    xrValidator.Close()
                End Try
            End If

        End If

        xmlReader = Nothing
        xrValidator = Nothing

        ValidateXML = bResult

    End Function

    ' Validates an XML file against its XML schema. Returns boolean result
    '
    ' sXmlPath : XML file
    ' sSchemaPath : XSD File
    Public Overloads Shared Function ValidateXML(ByVal sXmlPath As String, _
    ByVal sSchemaPath As String) As Boolean
        ' Same as the three-argument overload with an empty namespace, which
        ' GetXMLValidatingReader replaces with its tempuri default.
        Dim bResult As Boolean = True
        Dim xrValidator As XmlValidatingReader
        Dim xmlReader As XmlTextReader

        ' 1st load the XML file
        Try
            xmlReader = New XmlTextReader(sXmlPath)
        Catch ex As Exception
            bResult = False
            Throw ex
        End Try

        If bResult Then
            ' 2nd validate it with its XSD (returned in bResult)
            ' Empty string for namespace means the one in the XSD will be used
            xrValidator = GetXMLValidatingReader(xmlReader, sSchemaPath, bResult, "")

            If bResult Then
                Try
                    While xrValidator.Read
                    End While
                Catch ex As Exception
                    bResult = False
                    Throw ex
                Finally
                    xmlReader.Close()
                    xrValidator.Close()
                End Try
            End If

        End If


        xmlReader = Nothing
        xrValidator = Nothing

        ValidateXML = bResult

    End Function

    ' Transforms the input XML file and returns the new XML content
    ' using the input XSL file
    '
    ' sXML: xml contents
    ' bXMLIsPath: If True, indicates the sXML is not contents but XML file path
    ' sXSL: xsl contents
    ' bXSLIsPath: If True, indicates the sXSL is not contents but XSL contents path
    ' xsTransform transformed XSL structure
    Overloads Public Shared Function XSLTransformation( _
     ByVal sXML As String, ByVal bXMLIsPath As Boolean, _
     ByVal sXSL As String, ByVal bXSLIsPath As Boolean) As String
        Try
            Dim xslargs As XsltArgumentList = Nothing
            Return XSLTransformation(sXML, bXMLIsPath, sXSL, bXSLIsPath, xslargs)
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ' Transforms the input XML file and returns the new XML content
    ' using the input XSL file
    '
    ' sXML: xml contents
    ' bXMLIsPath: If True, indicates the sXML is not contents but XML file path
    ' sXSL: xsl contents
    ' bXSLIsPath: If True, indicates the sXSL is not contents but XSL contents path
    ' xsltArgs: contains the parameters passed on to the XSL transformation
    '
    ' xsTransform transformed XSL structure
    ' Note: to be passed to XML reader (consumer)
    Overloads Public Shared Function XSLTransformation( _
     ByVal sXML As String, ByVal bXMLIsPath As Boolean, _
     ByVal sXSL As String, ByVal bXSLIsPath As Boolean, _
     ByVal xslargs As XsltArgumentList) As String

        ' Core of the string-returning transform. The XML and XSL can each be given as content or
        ' as a path, and xslargs may be Nothing to run with the stylesheet's own parameter
        ' defaults.
        Dim xdoc As XmlDocument
        Dim xsltTransform As XslTransform
        Dim strmElem As MemoryStream
        Dim wtr As XmlTextWriter

        Try
            xdoc = LoadXML(sXML, bXMLIsPath)
            xsltTransform = LoadXSL(sXSL, bXSLIsPath)
            strmElem = New MemoryStream()
            ' A Nothing encoding makes XmlTextWriter write UTF-8, which is why the bytes are
            ' decoded with Encoding.UTF8 below. The two must change together.
            wtr = New XmlTextWriter(strmElem, Nothing)

            ' this transform function in this call meets the
            ' criteria for applying additional parameter(s) to the xsl file to
            ' be passed on when processing the xml file (multiples)
            ' input arguments at run time.
            ' applying the rules at code run time is much friendlier than using
            ' the traditional hard wired inline at edit time.
            If xslargs Is Nothing Then
                ' The transform starts at the root element, as in the file overload below, whatever
                ' declaration, comment or processing instruction comes before it.
                xsltTransform.Transform(xdoc.DocumentElement, Nothing, _
                                wtr, Nothing)
            Else
                ' The last argument is the XmlResolver. Passing Nothing means document() calls in
                ' the stylesheet are not resolved during the transform.
                xsltTransform.Transform(xdoc.DocumentElement, xslargs, _
                  wtr, Nothing)
            End If
            ' Flush moves the writer's buffered output into the memory stream before the stream is
            ' closed and read. Without it the result can be cut short.
            wtr.Flush()

            strmElem.Close()
            wtr.Close()

            ' MemoryStream.ToArray still returns the contents after Close, so the order above does
            ' not lose the output.
            Dim byteXml As Byte() = strmElem.ToArray()

            Return System.Text.Encoding.UTF8.GetString(byteXml)

        Catch ex As Exception
            Throw ex
        Finally
            xdoc = Nothing
            xsltTransform = Nothing
            strmElem = Nothing
            wtr = Nothing
        End Try
    End Function


    ' Transforms the input XML file and returns the new XML file
    ' using the input XSL file
    '
    ' sXML: xml contents
    ' bXMLIsPath: If True, indicates the sXML is not contents but XML file path
    ' sXSL: xsl contents
    ' bXSLIsPath: If True, indicates the sXSL is not contents but XSL contents path
    ' sOutputFilePath, the path for the output file
    ' xmlTransform transformed XSL structure
    Overloads Public Shared Sub XSLTransformation( _
    ByVal sXML As String, ByVal bXMLIsPath As Boolean, _
     ByVal sXSL As String, ByVal bXSLIsPath As Boolean, _
     ByVal sOutputFilePath As String)

        ' File-writing form of the transform. It takes no stylesheet arguments and returns
        ' nothing. The result exists only in sOutputFilePath.
        Dim xdoc As XmlDocument
        Dim xsltTransform As XslTransform
        Dim wtr As XmlTextWriter

        Try
            xdoc = LoadXML(sXML, bXMLIsPath)
            xsltTransform = LoadXSL(sXSL, bXSLIsPath)

            ' Creates or overwrites sOutputFilePath and writes UTF-8, because no encoding is
            ' given.
            wtr = New XmlTextWriter(sOutputFilePath, Nothing)

            ' The transform starts at the root element, so nodes placed before it in the source,
            ' such as comments, are not part of the input.
            xsltTransform.Transform(xdoc.DocumentElement, Nothing, _
                               wtr, Nothing)

            wtr.Flush()
            wtr.Close()

        Catch ex As Exception
            Throw ex
        Finally
            xdoc = Nothing
            xsltTransform = Nothing
            If wtr IsNot Nothing Then wtr.Close()
            wtr = Nothing
        End Try
    End Sub

    ' Loads an XmlDocument with the input parameter value
    '
    ' sXML: xml contents
    ' bXMLIsPath: If True, indicates the sXML is not contents but XML file path
    ' xdoc is returned the XmlDocument structure
    Public Shared Function LoadXML(ByVal sXML As String, ByVal bXMLIsPath As Boolean) As XmlDocument
        ' bXMLIsPath chooses between Load, which takes a path or URL, and LoadXml, which parses
        ' sXML as markup. An empty or malformed string throws XmlException.
        Try
            Dim xdoc As New XmlDocument

            ' Load the XML file
            If bXMLIsPath Then
                xdoc.Load(sXML)
            Else
                xdoc.LoadXml(sXML)
            End If

            Return xdoc
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ' Loads the XSL transform with the input parameter value
    '
    ' sXSL: xsl contents
    ' bXSLIsPath: If True, indicates the sXSL is not contents but XSL contents path
    ' xsTransform transformed XSL structure
    Public Shared Function LoadXSL(ByVal sXSL As String, ByVal bXSLIsPath As Boolean) As XslTransform
        ' bXSLIsPath chooses between loading from a file path or URL and parsing sXSL as
        ' stylesheet text.
        Dim xsTransform As New XslTransform
        Dim strmElem As MemoryStream
        Dim xReader As XmlTextReader

        Dim ev As System.Security.Policy.Evidence = Nothing

        Try
            If bXSLIsPath Then
                xsTransform.Load(sXSL)
            Else
                ' The XSL string is fed to the reader as UTF-8 bytes. An encoding declaration
                ' inside the string naming a different encoding would not match those bytes.
                strmElem = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sXSL))
                xReader = New XmlTextReader(strmElem)

                ' The Nothing resolver means xsl:include and xsl:import in string-supplied
                ' stylesheets cannot be resolved. A path-loaded stylesheet at the line above uses
                ' the default resolver.
                xsTransform.Load(xReader, Nothing, ev)
            End If

            Return xsTransform
        Catch ex As Exception
            Throw ex
        Finally
            strmElem = Nothing
            xReader = Nothing
        End Try
    End Function

#End Region

#Region " Represent DataSets as XML "
    'Serialize a DataSet into a String containing its XML schema and XML data
    Public Shared Function GetXmlDataAndSchemaFromDataset(ByVal dSet As DataSet) As String
        ' Returns the XML that XmlSerializer produces for the DataSet. GetDataSetFromXmlString is
        ' its reader.
        Dim strStream As MemoryStream
        Dim tr As TextReader
        Dim tw As TextWriter
        Dim dserial As XmlSerializer
        Dim xmlDataAndSchema As String

        Try
            strStream = New MemoryStream
            ' The writer and the reader at the rewind below must use the same encoding.
            ' GetDataSetFromXmlString also assumes UTF-16, so all three must change together.
            tw = New StreamWriter(strStream, System.Text.Encoding.Unicode)

            ' The serializer is built for the runtime type, so a typed DataSet is written through
            ' its own type. GetDataSetFromXmlString always reads back into a plain DataSet. A
            ' Nothing dSet throws here.
            dserial = New XmlSerializer(dSet.GetType)
            dserial.Serialize(tw, dSet)
            tw.Flush()

            ' Rewinds to the start; the stream sits at its end after the write.
            strStream.Position = 0
            tr = New StreamReader(strStream, System.Text.Encoding.Unicode)

            xmlDataAndSchema = tr.ReadToEnd
            Return xmlDataAndSchema
        Catch ex As Exception
            Throw ex
        Finally
            If (Not tw Is Nothing) Then
                tw.Close()
                tw = Nothing
            End If
            If (Not tr Is Nothing) Then
                tr.Close()
                tr = Nothing
            End If
            If (Not strStream Is Nothing) Then

                strStream.Close()
                strStream = Nothing
            End If
            dserial = Nothing
        End Try
    End Function

    'Returns a new DataSet from values of xmlDataAndSchema
    Public Shared Function GetDataSetFromXmlString(ByVal sXmlDataAndSchema As String) As DataSet
        ' Reverse of GetXmlDataAndSchemaFromDataset. A Nothing string throws before any
        ' deserialization.
        Dim dSet As DataSet
        Dim strStream As MemoryStream
        Dim xser As XmlSerializer

        Try
            ' The string is turned into UTF-16 bytes to match the encoding
            ' GetXmlDataAndSchemaFromDataset writes with.
            strStream = New MemoryStream(System.Text.Encoding.Unicode.GetBytes(sXmlDataAndSchema))
            strStream.Position = 0

            xser = New XmlSerializer(GetType(DataSet))
            dSet = CType(xser.Deserialize(strStream), DataSet)
            Return dSet
        Catch ex As System.Exception
            Throw ex
        Finally
            If (Not strStream Is Nothing) Then
                strStream.Close()
                strStream = Nothing
            End If
            xser = Nothing
        End Try
    End Function

#End Region

#Region "New methods added"

    Shared Function xmlToDataSet(ByVal xmlstring As String) As DataSet

        Try
            ' ReadXml uses any inline schema in the string and otherwise infers tables and columns
            ' from the elements. A Nothing string throws when the StringReader is created.
            Dim ds As DataSet = New DataSet()
            Dim xmlRead As Xml.XmlReader = Xml.XmlReader.Create(New StringReader(xmlstring))
            ds.ReadXml(xmlRead)
            Return ds
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'Checks that given xml string containing DataSet values has rows, returns false
    'if XmlDataAndSchema has zero rows
    Public Shared Function XmlDataAndSchemaHasRows(ByVal sXmlDataAndSchema As String) As Boolean
        Dim xmlDoc As XmlDocument
        Dim retNodeList As XmlNodeList

        Try
            xmlDoc = New XmlDocument()
            xmlDoc.LoadXml(sXmlDataAndSchema)

            ' Matches only elements whose qualified name is exactly "NewDataSet", the default
            ' DataSetName. A DataSet with another name, or a prefixed element, always gives False.
            ' Rows are inferred only from whether that element is present.
            retNodeList = xmlDoc.GetElementsByTagName("NewDataSet")

            If retNodeList.Count = 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Merges values of parameter NewDataSet in xmlDataAndSchema with values of xmlData
    Public Shared Function MergeXmlDataAndSchema(ByVal sXmlDataAndSchema As String, ByVal sXmlData As String) As String

        ' Both documents must contain a NewDataSet element. The first match in each is used, and
        ' if either lacks one, the (0) index below is Nothing and a NullReferenceException is
        ' thrown.
        Const XTagName As String = "NewDataSet"
        Dim i As Integer

        Try

            Dim xmlBlank As XmlDocument = New XmlDocument()
            Dim xmlPlus As XmlDocument = New XmlDocument
            xmlPlus.LoadXml(sXmlDataAndSchema)
            xmlBlank.LoadXml(sXmlData)

            Dim xnodeListBlank As XmlNodeList = xmlBlank.GetElementsByTagName(XTagName)
            Dim xnodeListPlus As XmlNodeList = xmlPlus.GetElementsByTagName(XTagName)

            ' The source list is read by index and only copies are appended. The source document
            ' is left unchanged, and the copies follow any children already in sXmlData's element.
            For i = 0 To xnodeListPlus(0).ChildNodes.Count - 1
                Dim xnode As XmlNode = xnodeListPlus(0).ChildNodes(i)
                ' Nodes belong to the document that created them. They must be imported deeply
                ' into xmlBlank before AppendChild, which rejects a node from another document.
                xnode = xmlBlank.ImportNode(xnode, True)
                xnodeListBlank(0).AppendChild(xnode)
            Next

            ' The result is sXmlData's document with the extra children added, not
            ' sXmlDataAndSchema.
            Return xmlBlank.OuterXml

        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region " Private specifics "

    ' Builds the information for every dRow as ELEMENT node
    '
    ' oTabla: source values
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    ' sRootNodeName: Name of the root node
    ' sChildNodeName: Name of Elements/Nodes for each DataRow. By default, none name is used
    ' sEncoding: Character set used for the XMl-Encoding attribute in the root node
    ' bShowNullString: If TRUE, explicitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function sBuildXMLNodes(ByVal oTabla As DataTable, _
    ByVal bSingleRecord As Boolean, ByVal sRootNodeName As String, _
    ByVal sChildNodeName As String, ByVal sEncoding As String, ByVal bShowNullString As Boolean) As String
        ' Table builder behind GetXMLFromDataTable. When bSingleRecord is False, every row gets
        ' one sChildNodeName element under the root, holding one element per column.
        Dim xnCurr, xnNew As XmlNode
        Dim dReg As DataRow
        Dim xdoc As XmlDocument
        Dim iCol As Integer
        Dim sColName, sValue As String

        Try
            ' The root element is built by joining strings and parsing them, so the root name must
            ' be a valid XML name. An empty name gives "</>" and LoadXml throws. sEncoding is
            ' either empty or a full declaration, which OuterXml returns at the front.
            xdoc = New XmlDocument()

            ' Add ROOT node
            xdoc.LoadXml(sEncoding & "<" & sRootNodeName & "/>")

            ' iterate all rows
            If oTabla.Rows.Count = 0 Then
                ' Add child record node, only if not "single record row"
                If Not bSingleRecord Then
                    xnCurr = xdoc.CreateElement(sChildNodeName)
                    xdoc.DocumentElement.AppendChild(xnCurr)
                End If

                ' In zero-rows structures, the child elements are the datatable's column names
                For iCol = 0 To oTabla.Columns.Count - 1

                    sColName = oTabla.Columns(iCol).ColumnName

                    ' create node
                    xnCurr = xdoc.CreateElement(sColName)
                    If bSingleRecord Then
                        ' add it to the root node
                        xdoc.DocumentElement.AppendChild(xnCurr)
                    Else
                        ' With no rows, FirstChild is the single empty record created above. The
                        ' output is an empty template, for example <Table><Record><Id /><Name
                        ' /></Record></Table>.
                        xdoc.DocumentElement.FirstChild.AppendChild(xnCurr)
                    End If

                Next
            Else
                ' iterate all rows
                For Each dReg In oTabla.Rows
                    ' Add child record node, only if not "single record row"
                    If Not bSingleRecord Then
                        xnCurr = xdoc.CreateElement(sChildNodeName)
                        xdoc.DocumentElement.AppendChild(xnCurr)
                    End If

                    ' iterate columns for every row
                    For iCol = 0 To oTabla.Columns.Count - 1

                        sColName = oTabla.Columns(iCol).ColumnName
                        ' Values are formatted by ToString under the current culture, so a decimal
                        ' 1.5 can come out as "1,5". A row in the Deleted state is still in Rows,
                        ' and reading its values throws.
                        sValue = dReg(iCol).ToString


                        ' Append node
                        xnCurr = xdoc.CreateElement(sColName)

                        ' The marker goes in as text, so it is escaped on output. DBNull with
                        ' bShowNullString gives <Col>&lt;NULL&gt;</Col>. Without the flag,
                        ' DBNull.ToString gives an empty text node and <Col></Col>, which looks
                        ' the same as an empty string.
                        If bShowNullString AndAlso dReg.Item(iCol) Is DBNull.Value Then
                            xnNew = xdoc.CreateTextNode("<NULL>")
                        Else
                            xnNew = xdoc.CreateTextNode(sValue)
                        End If

                        xnCurr.AppendChild(xnNew)

                        ' add it to the record node
                        If bSingleRecord Then
                            ' add it to the root node
                            xdoc.DocumentElement.AppendChild(xnCurr)
                        Else
                            ' LastChild is the record element appended at the top of this row's
                            ' loop, so each column lands in the current row's record. Nothing else
                            ' may be appended to the root between those two points.
                            xdoc.DocumentElement.LastChild.AppendChild(xnCurr)
                        End If
                    Next

                Next
            End If

            ' return the outerXml
            sBuildXMLNodes = xdoc.OuterXml

        Catch ex As Exception
            Throw ex

        Finally
            xdoc = Nothing
            xnCurr = Nothing
            xnNew = Nothing
            dReg = Nothing
        End Try

    End Function

    ' Returns a string with the XML node representation of a datarow
    '
    ' dRow As value
    ' sNodeName: Name for the NODE name
    ' sEncoding: Character set used for the XMl-Encoding attribute in the root node
    ' bShowNullString: If TRUE, explitly shows every DataColumn value which contains DBNull
    Public Overloads Shared Function sBuildXMLNodes(ByVal dRow As DataRow, _
        ByVal sNodeName As String, ByVal sEncoding As String, ByVal bShowNullString As Boolean) As String
        ' Single-row form of sBuildXMLNodes. The root is named sNodeName and there is no record
        ' level.
        Dim xnCurr, xnNew As XmlNode
        Dim dTable As DataTable
        Dim xdoc As XmlDocument
        Dim iCol As Integer
        Dim sColName, sValue As String

        Try
            xdoc = New XmlDocument()

            ' Add ROOT node
            xdoc.LoadXml(sEncoding & "<" & sNodeName & "/>")

            ' iterate all columns
            If dRow IsNot Nothing Then
                ' Each column becomes one child element of the root, in column order. A Nothing
                ' row gives only the root element.
                dTable = dRow.Table
                For iCol = 0 To dTable.Columns.Count - 1

                    sColName = dTable.Columns(iCol).ColumnName
                    sValue = dRow(iCol).ToString

                    ' Create node
                    xnCurr = xdoc.CreateElement(sColName)

                    ' Append node
                    If bShowNullString AndAlso dRow.Item(iCol) Is DBNull.Value Then
                        xnNew = xdoc.CreateTextNode("<NULL>")
                    Else
                        xnNew = xdoc.CreateTextNode(sValue)
                    End If

                    xnCurr.AppendChild(xnNew)

                    ' add it to the root node
                    xdoc.DocumentElement.AppendChild(xnCurr)

                Next
            End If

            ' return the outerXml
            sBuildXMLNodes = xdoc.OuterXml

        Catch ex As Exception
            Throw ex

        Finally
            xdoc = Nothing
            xnCurr = Nothing
            xnNew = Nothing
        End Try

    End Function

    ' Writes a key/value pair into the appSettings section of the given XML file
    '
    ' sFile: path of the XML file
    ' key: key of the 'add' element
    ' value: value to be stored
    Public Shared Sub WriteSettingInFileXml(ByVal sFile As String, ByVal key As String, ByVal value As String)
        ' Unlike the config methods below, the target file is passed in and may be any XML file
        ' with an appSettings element. The file is rewritten in place.
        Dim xmlDoc As New XmlDocument()

        Try
            Dim elem As XmlElement
            Dim appNode As XmlNode

            xmlDoc.Load(sFile)

            ' retrieve the appSettings node
            appNode = xmlDoc.SelectSingleNode("//appSettings")
            ' When there is no appSettings section, nothing is changed or saved, and no error is
            ' raised. The '//add' search starts at the document root, so the first add element
            ' with that key anywhere in the file is the one matched. A key containing a single
            ' quote makes the XPath invalid and throws.
            If Not appNode Is Nothing Then
                ' select the 'add' element that contains the key
                elem = DirectCast(appNode.SelectSingleNode(String.Format("//add[@key='{0}']", key)), XmlElement)
                If Not elem Is Nothing Then
                    ' if it exists, modify it
                    elem.SetAttribute("value", value)
                Else
                    ' if not, create a new 'add' element and append it to
                    ' the 'appSettings' node
                    elem = xmlDoc.CreateElement("add")
                    elem.SetAttribute("key", key)
                    elem.SetAttribute("value", value)
                    appNode.AppendChild(elem)
                End If
                ' save the file
                xmlDoc.Save(sFile)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            xmlDoc = Nothing
        End Try
    End Sub

    ' Transforms the input XML file with the input XSL-FO file and returns the new content
    '
    ' sXML: xml contents
    ' bXMLIsPath: If True, indicates the sXML is not contents but XML file path
    ' sRutaXSL: xsl contents
    ' bXSLIsPath: If True, indicates the sRutaXSL is not contents but XSL contents path
    Public Shared Function XSLFOTransformation(ByVal sXML As String, ByVal bXMLIsPath As Boolean, _
    ByVal sRutaXSL As String, ByVal bXSLIsPath As Boolean) As String

        ' Same pipeline as XSLTransformation with no stylesheet arguments. The output is decoded
        ' as UTF-8 to match the writer, which is given no encoding.
        Dim xdoc As XmlDocument
        Dim xsltTransform As XslTransform
        Dim strmElem As MemoryStream
        Dim wtr As XmlTextWriter
        Dim sResult As String

        Try
            xdoc = LoadXML(sXML, bXMLIsPath)
            xsltTransform = LoadXSL(sRutaXSL, bXSLIsPath)
            strmElem = New MemoryStream()
            wtr = New XmlTextWriter(strmElem, Nothing)

            xsltTransform.Transform(xdoc.DocumentElement, Nothing, _
                            wtr, Nothing)
            wtr.Flush()

            strmElem.Close()
            wtr.Close()

            sResult = System.Text.Encoding.UTF8.GetString(strmElem.ToArray())
            Return sResult

        Catch ex As Exception
            Throw ex
        Finally
            xdoc = Nothing
            xsltTransform = Nothing
            strmElem = Nothing
            wtr = Nothing
        End Try
    End Function


    ' Builds the information for every dRow as ELEMENT node
    '
    ' oTabla: source values
    ' bSingleRecord: if TRUE treats the Datatable as a single DataRow. By default, FALSE
    ' sRootNodeName: Name of the root node
    ' sChildNodeName: Name of Elements/Nodes for each DataRow. By default, is none name is used
    Private Overloads Shared Function sBuildXMLAttributes(ByVal oTabla As DataTable, _
    ByVal bSingleRecord As Boolean, ByVal sRootNodeName As String, ByVal sChildNodeName As String, _
    ByVal sEncoding As String, ByVal bShowNullString As Boolean) As String
        ' Attribute form of the table builder. Each column becomes an attribute on the record
        ' element, or on the root when bSingleRecord is True.
        Dim xattNew As XmlAttribute
        Dim xnCurr, xnNew As XmlNode
        Dim dReg As DataRow
        Dim xdoc As XmlDocument
        Dim iCol As Integer
        Dim sColName, sValue As String

        Try
            xdoc = New XmlDocument()

            ' Add ROOT node
            xdoc.LoadXml(sEncoding & "<" & sRootNodeName & "/>")

            ' iterate all rows
            If oTabla.Rows.Count = 0 Then
                ' Add child record node, only if not "single record row"
                If Not bSingleRecord Then
                    xnCurr = xdoc.CreateElement(sChildNodeName)
                    xdoc.DocumentElement.AppendChild(xnCurr)
                End If

                ' In zero-rows structures, the child elements are the datatable's column names
                For iCol = 0 To oTabla.Columns.Count - 1

                    sColName = oTabla.Columns(iCol).ColumnName

                    ' Append attribute
                    xattNew = xdoc.CreateAttribute(sColName)
                    If bSingleRecord Then
                        ' add it to the root node
                        xdoc.DocumentElement.Attributes.Append(xattNew)
                    Else
                        ' With no rows, this adds empty attributes to the single empty record, for
                        ' example <Table><Record Id="" Name="" /></Table>.
                        xdoc.DocumentElement.FirstChild.Attributes.Append(xattNew)
                    End If

                Next
            Else
                ' iterate all rows
                For Each dReg In oTabla.Rows
                    ' Add child record node, only if not "single record row"
                    If Not bSingleRecord Then
                        xnCurr = xdoc.CreateElement(sChildNodeName)
                        xdoc.DocumentElement.AppendChild(xnCurr)
                    End If

                    ' iterate columns for every row
                    For iCol = 0 To oTabla.Columns.Count - 1

                        sColName = oTabla.Columns(iCol).ColumnName
                        sValue = dReg(iCol).ToString


                        ' Append attribute
                        xattNew = xdoc.CreateAttribute(sColName)

                        If bShowNullString AndAlso dReg.Item(iCol) Is DBNull.Value Then
                            xnNew = xdoc.CreateTextNode("<NULL>")
                        Else
                            xnNew = xdoc.CreateTextNode(sValue)
                        End If

                        ' Text appended to an attribute becomes its value and is escaped on
                        ' output, so "<NULL>" is written as &lt;NULL&gt;.
                        xattNew.AppendChild(xnNew)

                        ' add it to the record node
                        If bSingleRecord Then
                            ' add it to the root node
                            xdoc.DocumentElement.Attributes.Append(xattNew)
                        Else
                            ' Attributes.Append replaces an attribute of the same name. With
                            ' bSingleRecord and more than one row, each row overwrites the
                            ' previous row's attributes on the root, so only the last row's values
                            ' remain.
                            xdoc.DocumentElement.LastChild.Attributes.Append(xattNew)
                        End If
                    Next

                Next
            End If

            ' return the outerXml
            sBuildXMLAttributes = xdoc.OuterXml

        Catch ex As Exception
            Throw ex

        Finally
            xdoc = Nothing
            xnNew = Nothing
            xnCurr = Nothing
            xattNew = Nothing
            dReg = Nothing
        End Try

    End Function

    ' Returns a string with the XML node representation of a datarow
    '
    ' dRow As value
    ' sNodeName: Name for the NODE name
    Private Overloads Shared Function sBuildXMLAttributes(ByVal dRow As DataRow, ByVal sNodeName As String, _
    ByVal sEncoding As String, ByVal bShowNullString As Boolean) As String
        ' The attribute form of the single-row builder. A Nothing row gives only the root element,
        ' with any declaration in front.
        Dim xattNew As XmlAttribute
        Dim xnCurr, xnNew As XmlNode
        Dim dTable As DataTable
        Dim xdoc As XmlDocument
        Dim iCol As Integer
        Dim sColName, sValue As String

        Try
            xdoc = New XmlDocument()

            ' Add ROOT node
            xdoc.LoadXml(sEncoding & "<" & sNodeName & "/>")

            ' iterate all columns
            If dRow IsNot Nothing Then
                ' Each column becomes one attribute on the root. DBNull without bShowNullString
                ' gives an empty attribute such as Name="".
                dTable = dRow.Table
                For iCol = 0 To dTable.Columns.Count - 1

                    sColName = dTable.Columns(iCol).ColumnName
                    sValue = dRow(iCol).ToString

                    ' Append attribute
                    xattNew = xdoc.CreateAttribute(sColName)

                    If bShowNullString AndAlso dRow.Item(iCol) Is DBNull.Value Then
                        xnNew = xdoc.CreateTextNode("<NULL>")
                    Else
                        xnNew = xdoc.CreateTextNode(sValue)
                    End If

                    xattNew.AppendChild(xnNew)

                    ' add it to the root node
                    xdoc.DocumentElement.Attributes.Append(xattNew)

                Next
            End If

            ' return the outerXml
            sBuildXMLAttributes = xdoc.OuterXml

        Catch ex As Exception
            Throw ex

        Finally
            xdoc = Nothing
            xnNew = Nothing
            xnCurr = Nothing
            xattNew = Nothing
        End Try

    End Function


    ' Returns a XMLValidatingReader for the input XML file. This Reader requires to be read
    ' until entire structure is parsed if the XSD validation process is to be completed
    '
    ' sFilePath:  XML path
    ' sSchemaPath:  XML schema path
    ' bResult: Returns if entire file was parsed successfully
    ' sSchemaNameSpace, the namespace used to identify the XML schema in use
    ' XmlValidatingReader: provides the validation per se of the XML input file
    Private Overloads Shared Function GetXMLValidatingReader(ByVal xReader As XmlTextReader, _
    ByVal sSchemaPath As String, ByRef bResult As Boolean, _
     Optional ByVal sSchemaNameSpace As String = "") As Xml.XmlValidatingReader
        ' bResult is set to False only just before an exception is rethrown, so a caller that
        ' catches nothing never sees False from here.
        Dim xrValidator As XmlValidatingReader
        Dim xrSchema As Xml.Schema.XmlSchemaCollection

        Try
            xrValidator = New XmlValidatingReader(xReader)
            xrValidator.ValidationType = ValidationType.Schema

            xrSchema = New Xml.Schema.XmlSchemaCollection
            If sSchemaNameSpace = "" Then
                sSchemaNameSpace = "http://tempuri.org/" & IOUtils.GetFileNameFromPath(sSchemaPath)
            End If
            xrSchema.Add(sSchemaNameSpace, sSchemaPath)

            xrValidator.Schemas.Add(xrSchema)

        Catch ex As System.Exception
            bResult = False
            Throw ex
        End Try

        Return xrValidator

    End Function

    ' Returns a string with the xmlversion and encoding attributes.
    ' Right now, only Encoding attribute is used in a standard XML file
    '
    ' oCharEncoding: one of the possible values of character sets
    Private Shared Function sGetEncoding(ByVal iCodePage As XMLCharEncoding) As String
        Dim oEncoding As System.Text.Encoding
        Dim sEncodingAttribute As String

        Try
            ' DEFAULT_ENCODING gives an empty string, so no declaration is emitted. Any other
            ' value gives a full declaration; for UTF8 (65001) that is <?xml version="1.0"
            ' encoding="utf-8"?>.
            If iCodePage = XMLCharEncoding.DEFAULT_ENCODING Then
                sGetEncoding = ""
            Else
                ' get a reference to the encoding that uses the requested code page (char set)
                oEncoding = System.Text.Encoding.GetEncoding(CInt(iCodePage))

                ' this string will be used as the line "XML" in our XML document
                sEncodingAttribute = "<?xml version=""1.0"" encoding=""" & oEncoding.BodyName & """?>"

                sGetEncoding = sEncodingAttribute
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Edits the key in "&lt;entry assembly&gt;.exe.config" on disk. The running process's
    ''' ConfigurationManager view is not changed by this.
    ''' </summary>
    Public Shared Function SetValueAppSettings(ByVal key As String, ByVal value As String) As Boolean
        Dim xmlDoc As New XmlDocument()
        ' override target file with the one in the current folder
        loadConfigDoc(xmlDoc)
        ' retrieve the appSettings node
        node = xmlDoc.SelectSingleNode("//appSettings")
        ' raise exception if node not found
        If node Is Nothing Then
            ' throw an exception instead of returning false
            Throw New InvalidOperationException("appSettings section not found")
        End If
        ' A missing appSettings section throws above, before this Try. Any failure from here on,
        ' including a failed save, returns False instead.
        Try
            ' select the 'add' element that contains the key
            Dim elem As XmlElement = DirectCast(node.SelectSingleNode(String.Format("//add[@key='{0}']", key)), XmlElement)
            If Not elem Is Nothing Then
                ' if it exists, modify it
                elem.SetAttribute("value", value)
            Else
                ' if not, create a new 'add' element and append it to
                ' the 'appSettings' node
                elem = xmlDoc.CreateElement("add")
                elem.SetAttribute("key", key)
                elem.SetAttribute("value", value)
                node.AppendChild(elem)
            End If
            ' save the file
            saveConfigDoc(xmlDoc, docName)
            ' return a successful code
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Looks up a Database element by its Name attribute anywhere in the file and sets its
    ''' ConnectionString. A missing Databases section throws; later failures return False.
    ''' </summary>
    Public Shared Function SetValueDatabase(ByVal key As String, ByVal value As String) As Boolean
        Dim xmlDoc As New XmlDocument()
        ' override target file with the one in the current folder
        loadConfigDoc(xmlDoc)
        ' retrieve the Databases node
        node = xmlDoc.SelectSingleNode("//Databases")
        ' raise exception if node not found
        If node Is Nothing Then
            ' throw an exception instead of returning false
            Throw New InvalidOperationException("Databases section not found")
        End If
        Try
            ' select the 'Database' element that contains the key
            Dim elem As XmlElement = DirectCast(node.SelectSingleNode(String.Format("//Database[@Name='{0}']", key)), XmlElement)
            If Not elem Is Nothing Then
                ' if it exists, modify it
                elem.SetAttribute("ConnectionString", value)
            Else
                ' if not, create a new 'Database' element and append it to
                ' the 'Databases' node
                elem = xmlDoc.CreateElement("Database")
                elem.SetAttribute("Name", key)
                elem.SetAttribute("ConnectionString", value)
                node.AppendChild(elem)
            End If
            ' save the file
            saveConfigDoc(xmlDoc, docName)
            ' return a successful code
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites cfgDocPath as indented UTF-8. Whitespace from the loaded file is not kept, so the
    ''' file's layout is rewritten on every save.
    ''' </summary>
    Private Shared Sub saveConfigDoc(ByVal cfgDoc As XmlDocument, ByVal cfgDocPath As String)
        Try
            Dim xmlWriter As New XmlTextWriter(cfgDocPath, Nothing)
            xmlWriter.Formatting = Formatting.Indented
            cfgDoc.WriteTo(xmlWriter)
            xmlWriter.Flush()
            xmlWriter.Close()
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Instance method, unlike the rest, so it needs an XmlUtils object. All failures return False,
    ''' including a missing section or a key that is not found, where RemoveChild receives Nothing
    ''' and throws.
    ''' </summary>
    Public Function removeElement(ByVal elementKey As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument()

            ' override target file with the one in the current folder
            loadConfigDoc(xmlDoc)

            ' retrieve the appSettings node
            node = xmlDoc.SelectSingleNode("//appSettings")
            ' raise exception if node not found
            If node Is Nothing Then
                ' throw an exception instead of returning false
                Throw New InvalidOperationException("appSettings section not found")
            End If
            ' remove the 'add' element with the appropriate key
            node.RemoveChild(node.SelectSingleNode(String.Format("//add[@key='{0}']", elementKey)))

            ' save the file back
            saveConfigDoc(xmlDoc, docName)
            Return True
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads "&lt;entry assembly name&gt;.exe.config", for example MyApp.exe.config. The relative
    ''' path is resolved against the current directory, not the application folder. GetEntryAssembly
    ''' is Nothing when the entry point is not a managed executable, and this line then throws.
    ''' </summary>
    Private Shared Function loadConfigDoc(ByVal cfgDoc As XmlDocument) As XmlDocument
        docName = Assembly.GetEntryAssembly.GetName.Name
        docName &= ".exe.config"
        cfgDoc.Load(docName)
        Return cfgDoc
    End Function


#End Region

End Class
