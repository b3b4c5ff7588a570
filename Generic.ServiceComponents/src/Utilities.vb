Imports System.Runtime.InteropServices
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Globalization
Imports Generic.Log
Imports System.Drawing.Printing
Imports System.IO.Compression
Imports System.Data.SqlClient


Public Class Utilities

    ''' <summary>
    ''' Enumerado de datos para la ordenación de la búsqueda
    ''' </summary>
    ''' <remarks></remarks>
    Enum DataOrdering
        Asc = 1
        Desc = 2
    End Enum

    Private Declare Function BitBlt Lib "Gdi32.dll" _
       (ByVal iHdcDest As IntPtr, ByVal iXDest As Integer, _
        ByVal iYDest As Integer, ByVal iWidth As Integer, _
        ByVal iHeight As Integer, ByVal iHdcSrc As IntPtr, _
        ByVal iXSrc As Integer, ByVal iYSrc As Integer, _
        ByVal iRop As Integer) As Boolean

#Region "Atributos privados"
    Private Const SRC_COPY As Integer = &HCC0020
#End Region

#Region "Usuarios"

    ' ********************************************************************************
    ' * Name:	       GetUserAndDomain       
    ' * Description:  Obtiene el identificador del usuario con dominio ej: iduser
    ' *               
    ' * Arguments:    Devuelve un string con el usuario
    ' *               
    ' * Returns:      
    ' *               
    ' * History:      07/11/2005
    ' *               Original version
    ' ********************************************************************************
    Public Shared Sub GetUserAndDomain(ByRef sUser As String, ByRef sDomain As String)

        ' ********************************************************************
        Const cmtThisMethod As String = "GetUserAndDomain"
        ' ********************************************************************

        Dim sDomainAndUser As String

        Try
            sDomainAndUser = System.Security.Principal.WindowsIdentity.GetCurrent.Name

            If sDomainAndUser <> "" Then
                SplitUserAndDomain(sDomainAndUser, sUser, sDomain)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Sub SplitUserAndDomain(ByVal sDomainAndUser As String, ByRef sUser As String, ByRef sDomain As String)

        ' ********************************************************************
        Const cmtThisMethod As String = "SplitUserAndDomain"
        ' ********************************************************************

        Dim DomainAndUser() As String

        Try
            sUser = ""
            sDomain = ""
            DomainAndUser = sDomainAndUser.Split("\"c)
            If DomainAndUser.GetLength(0) = 2 Then
                sDomain = DomainAndUser(0)
                sUser = DomainAndUser(1)
            End If
        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ' ********************************************************************************
    ' * Name:	       GetUserAndDomainWeb        
    ' * Description:  Obtiene el identificador del usuario con dominio ej: iduser
    ' *               
    ' * Arguments:    Recibe un objeto Request procedente de una sesión Web.
    ' *               Devuelve un string con el usuario
    ' *               
    ' * Returns:      
    ' *               
    ' * History:      07/11/2005
    ' *               Original version
    ' ********************************************************************************
    Public Shared Sub GetWebUserAndDomain(ByVal oRequest As HttpRequest, ByRef sUser As String, ByRef sDomain As String)

        ' ********************************************************************
        Const cmtThisMethod As String = "GetUserAndDomainWeb"
        ' ********************************************************************

        Dim sDomainAndUser As String

        Try
            ' Este método retorna el dominio y el usuario todo junto, con lo que hay que separarlo
            sDomainAndUser = GetWebUserAndDomain(oRequest)
            SplitUserAndDomain(sDomainAndUser, sUser, sDomain)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Function GetWebUserAndDomain(ByVal oRequest As HttpRequest) As String

        ' ********************************************************************
        Const cmtThisMethod As String = "GetWebUserAndDomain"
        ' ********************************************************************

        Try
            GetWebUserAndDomain = oRequest.ServerVariables("AUTH_USER")
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

#Region "Funciones para base de datos"

    Public Shared Function GetSeparatedStringFromDataTable(ByVal dTableData As DataTable, ByVal sColumn As String, ByVal sRow As String) As String
        '=======================================================================================
        ' Método: GetSeparatedStringFromDataTable
        '---------------------------------------------------------------------------------------
        ' Parámetros:
        '   dTableData: datos a formatear
        '   sColumn: String con el valor a concatenar a continuación de cada valor
        '   sRow: String con el valor a concatanar a final de cada fila.
        ' Retorno: el string con los valores separados
        '---------------------------------------------------------------------------------------
        ' Se recorre la tabla de datos y se concatenan los valores en un final string.
        ' En cada columna se añade el contenido de sColumn, y en cada fila se añade el de
        ' sRow.
        '=======================================================================================

        ' ********************************************************************
        Const cmtThisMethod As String = "GetStringFromDataTable"
        ' ********************************************************************

        Dim icontRow As Integer
        Dim icontCol As Integer
        Dim sbDatos As StringBuilder
        Dim iTamano As Integer

        Try
            ' Se calcula un tamaño aproximado estimando que cada strign de la tabla tendrá 
            ' como máximo 50 caracteres.
            iTamano = dTableData.Rows.Count * dTableData.Columns.Count * 50

            ' Los datos irán a un StringBuilder
            sbDatos = New StringBuilder(iTamano)

            For icontRow = 0 To dTableData.Rows.Count - 1
                For icontCol = 0 To dTableData.Columns.Count - 1
                    If (icontCol = dTableData.Columns.Count - 1) Then
                        sbDatos.Append(dTableData.Rows(icontRow).Item(icontCol) & sRow)
                    Else
                        sbDatos.Append(dTableData.Rows(icontRow).Item(icontCol) & sColumn)
                    End If

                Next icontCol
            Next icontRow

            ' Se devuelve la salida
            GetSeparatedStringFromDataTable = sbDatos.ToString

            ' Liberar memoria
        Catch ex As Exception
            Throw ex
        Finally
            sbDatos = Nothing
        End Try

    End Function
    Public Shared Sub DeleteColumnsFromTable(ByRef dTable As DataTable, ByVal ParamArray sColumnNames() As String)

        ' ********************************************************************
        Const cmtThisMethod As String = "DeleteColumnsFromTable"
        ' ********************************************************************

        '=======================================================================================
        ' Método: DeleteColumnsFromTable
        '---------------------------------------------------------------------------------------
        ' Parámetros:
        '   TDatatable: Tabla que contiene las columnas
        '   sColumnNames: Array con los nombres de las columnas a mantener; el resto se elimina
        '     De esta manera se puede pasar un array o una lista de parámetros.
        '=======================================================================================

        Dim iColActual As Integer
        Dim iContDelete As Integer


        Try

            ' Se recorren todas las columnas del datatable
            For iColActual = 0 To dTable.Columns.Count - 1

                ' Si la columna actual no aparece en el array de parámetros se elimina
                If Array.IndexOf(sColumnNames, dTable.Columns.Item(iColActual - iContDelete).ColumnName) = -1 Then

                    dTable.Columns.Remove(dTable.Columns.Item(iColActual - iContDelete).ColumnName)
                    iContDelete += 1

                End If
            Next

        Catch ex As Exception

            Throw ex

        End Try

    End Sub

    Public Shared Sub AppendRowsToDataTable(ByVal dTableDest As DataTable, ByVal dTableSrc As DataTable)

        ' Primero hay que inhabilitar la carga de datos para acelerarla (el motivo es que
        ' la carga de cada fila implica por debajo renumerar las claves primarias del 
        ' datatable)

        ' ********************************************************************
        Const cmtThisMethod As String = "AppendRowsToDataTable"
        ' ********************************************************************

        Dim contFila As Integer


        Try

            dTableDest.BeginLoadData()

            ' Se recorren todas las filas de la tabla de origen y se exportan a la de destino
            For contFila = 0 To dTableSrc.Rows.Count - 1
                dTableDest.LoadDataRow(dTableSrc.Rows(contFila).ItemArray, True)
            Next

            dTableDest.EndLoadData()
        Catch ex As Exception

            Throw ex

        End Try
    End Sub
    Public Shared Function sDataTableToStringData(ByVal dtable As DataTable) As String
        Dim sTabla As String
        sTabla = ""
        Dim i As Integer
        Dim j As Integer

        Try
            For j = 0 To dtable.Columns.Count - 1
                sTabla = sTabla & dtable.Columns(j).ColumnName
                If j < dtable.Columns.Count - 1 Then
                    sTabla = sTabla & vbTab
                End If
            Next
            If dtable.Rows.Count > 0 Then
                sTabla = sTabla & vbNewLine
            End If
            For i = 0 To dtable.Rows.Count - 1
                For j = 0 To dtable.Columns.Count - 1
                    sTabla = sTabla & dtable.Rows.Item(i).Item(j).ToString
                    If j < dtable.Columns.Count - 1 Then
                        sTabla = sTabla & vbTab
                    End If
                Next
                If i < dtable.Rows.Count - 1 Then
                    sTabla = sTabla & vbNewLine
                End If
            Next

            Return sTabla
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#Region "Métodos para ejecutar aplicaciones en linea de comandos"

    Public Shared Function ExecuteCommandLineApp(ByVal sApplicationWithPath As String, ByVal bSincronous As Boolean, ByVal bVisible As Boolean) As Integer
        Dim oProcessInfo As ProcessStartInfo
        Dim oProc As Process


        Try

            oProcessInfo = New ProcessStartInfo("cmd.exe", "/C " & Chr(34) & sApplicationWithPath & Chr(34))


            oProcessInfo.CreateNoWindow = False

            If bVisible Then
                oProcessInfo.WindowStyle = ProcessWindowStyle.Normal

            Else
                oProcessInfo.WindowStyle = ProcessWindowStyle.Hidden

            End If
            oProc = Process.Start(oProcessInfo)


            ExecuteCommandLineApp = oProc.Id

            If bSincronous Then
                oProc.WaitForExit()
            End If
            oProc.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Shared Function ExecuteCommandLineAppWithArguments(ByVal sApplicationWithPath As String, ByVal bSincronous As Boolean, ByVal bVisible As Boolean, ByVal sArguments As String) As Integer
        Dim oProcessInfo As ProcessStartInfo
        Dim oProc As Process

        Try

            oProcessInfo = New ProcessStartInfo(sApplicationWithPath, sArguments)

            oProcessInfo.CreateNoWindow = False

            If bVisible Then
                oProcessInfo.WindowStyle = ProcessWindowStyle.Normal

            Else
                oProcessInfo.WindowStyle = ProcessWindowStyle.Hidden

            End If
            oProc = Process.Start(oProcessInfo)


            ExecuteCommandLineAppWithArguments = oProc.Id

            If bSincronous Then
                oProc.WaitForExit()
            End If
            oProc.Dispose()
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Shared Sub KillProcess(ByVal sProcessNameWithoutExtension As String, ByVal bAllInstances As Boolean)
        Try
            Dim oProcesses As Process() = Process.GetProcessesByName(sProcessNameWithoutExtension)
            KillProcess(oProcesses, bAllInstances)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Public Shared Sub KillProcess(ByVal sRemoteMachine As String, ByVal sProcessNameWithoutExtension As String, ByVal bAllInstances As Boolean)
        Try
            Dim oProcesses As Process() = Process.GetProcessesByName(sProcessNameWithoutExtension, sRemoteMachine)
            KillProcess(oProcesses, bAllInstances)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Shared Sub KillProcess(ByRef oProcesses As Process(), ByVal bAllInstances As Boolean)

        Dim iProc As Integer

        Try
            ' -------------------------------------------
            ' Se eliminan los procesos
            ' -------------------------------------------
            If bAllInstances Then

                ' Si no debe mantenerse ninguna instancia se eliminan todas las que correspondan
                For iProc = 0 To oProcesses.Length - 1
                    KillOneProcess(oProcesses(iProc))
                Next
            ElseIf oProcesses.Length > 0 Then

                ' Si debe eliminarse la primera instancia se elimina
                KillOneProcess(oProcesses(0))
            Else
                ' Si no hay ninguna instancia levantada, salir.

            End If

        Catch ex As Exception

            Throw ex
        End Try


    End Sub
    Public Shared Function IsProcessRunning(ByVal sProcessNameWithoutExtension As String) As Boolean

        Try
            Dim oProcesses As Process() = Process.GetProcessesByName(sProcessNameWithoutExtension)
            Return (oProcesses.Length > 0)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    Public Shared Function IsProcessRunning(ByVal sProcessNameWithoutExtension As String, ByVal sMachineName As String) As Boolean
        Try
            Dim oProcesses As Process() = Process.GetProcessesByName(sProcessNameWithoutExtension, sMachineName)
            Return (oProcesses.Length > 0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Shared Sub KillOneProcess(ByRef oProcess As Process)
        Try
            oProcess.Kill()
            oProcess.Dispose()
            oProcess = Nothing
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

#End Region

#Region "Funciones con arrays de bytes"
    Public Shared Function bCompareVectorOfBytes(ByVal FirstByte() As Byte, ByVal SecondByte() As Byte) As Boolean
        Dim iContElem As Integer

        Try
            ' Se recorren dos vectores de bytes y se compara elemento por elemento. Si tienen
            ' distinta longitud o dos elementos correspondientes son distintos se devuelve false.
            If FirstByte.Length <> SecondByte.Length Then Return False
            bCompareVectorOfBytes = True

            For iContElem = 0 To FirstByte.Length - 1
                If FirstByte(iContElem) <> SecondByte(iContElem) Then
                    bCompareVectorOfBytes = False
                End If

            Next iContElem

        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

#Region "Funciones con strings"
    Public Shared Function SplitByString(ByVal sStringToSplit As String, ByVal sSplitterString As String) As Array
        '=======================================================================================
        ' Funciones de la librería System.String confusas:
        '    IndexOf: busca un string dentro de un string y no el carácter como inexplicablemente
        '              se podría pensar
        '    Substring(n): devuelve la subcadena por encima de la posición n del string
        '    SubString(n, m): devuelve la subcadena de longitud m a partir de la posición n.
        '=======================================================================================

        Dim iIndex As Integer

        Try

            ' Se busca la existencia en la cadena original de la cadena de partición, y en su 
            ' caso se devuelve un array con las dos subcadenas.
            iIndex = sStringToSplit.IndexOf(sSplitterString)

            If iIndex < 0 Then

                ' Si no existe la cadena con la que se trata de partir sStringToSplit, se
                ' considera como válido el caso.
                Dim AOut(0) As String
                AOut(0) = sStringToSplit
                SplitByString = AOut
            Else

                Dim AOutPut(1) As String
                AOutPut(0) = sStringToSplit.Substring(0, iIndex)
                AOutPut(1) = sStringToSplit.Substring(iIndex + sSplitterString.Length)
                SplitByString = AOutPut

            End If
        Catch ex As Exception

            Throw ex

        End Try


    End Function

#End Region

#Region "Funciones con números"
	' ********************************************************************************
	' * Name:	       Round        
	' * Description:  Redondea matemáticamente un número al número de 
	' *               decimales que desee
	' *               
	' * Arguments:    El número dNumber a redondear y los decimales que se desea
	' *               que tenga el resultado iDecimalDigits
	' *               
	' * Returns:      Devuelve el número redondeado
	' *               
	' * History:      22/10/2005
	' *               Original version
	' ********************************************************************************

	Public Shared Function Round( _
		ByVal dNumber As Double, _
		ByVal iDecimalDigits As Integer) As Double

		' ********************************************************************
		Const cmtThisMethod As String = "Round"
		' ********************************************************************

		Dim dAuxNumber As Double
		Dim sAuxString As String
		Dim MultFactor As Integer

		Try
			MultFactor = CType(10 ^ (iDecimalDigits + 1), Integer)

			dAuxNumber = dNumber * MultFactor
			dAuxNumber = System.Math.Truncate(dAuxNumber)
			dAuxNumber = System.Math.Round(dAuxNumber)

			sAuxString = CType(dAuxNumber, String)
			If sAuxString.EndsWith("5") Then
				dAuxNumber = dAuxNumber + System.Math.Sign(dAuxNumber)
				dAuxNumber /= MultFactor
				dAuxNumber = System.Math.Round(dAuxNumber, iDecimalDigits)

			Else
				dAuxNumber = System.Math.Round(dNumber, iDecimalDigits)

			End If

			Round = dAuxNumber
		Catch ex As Exception
			Throw ex
		End Try
	End Function

	' ********************************************************************************
	' * Name:	       Round        
	' * Description:  Redondea matemáticamente un número al número de 
	' *               decimales que desee
	' *               
	' * Arguments:    El número dNumber a redondear y los decimales que se desea
	' *               que tenga el resultado iDecimalDigits
	' *               
	' * Returns:      Devuelve el número redondeado
	' *               
	' * History:      22/10/2005
	' *               Original version
	' ********************************************************************************

	Public Shared Function Round( _
		ByVal dNumber As Double, _
		ByVal iDecimalDigits As Integer, _
		ByVal sFormat As String _
	) As String
		Const cmtThisMethod As String = "Round"

		Dim sAuxString As String
		Dim RoundedNumber As Double

		Try

			' Se redondea el número con la función anterior
			RoundedNumber = Round(dNumber, iDecimalDigits)
			sAuxString = RoundedNumber.ToString(sFormat)

			' Se controla que el formato entraba en el string, por ejemplo, no podemos
			' guardar un 3.405 con formato {0:d2}.
			If _
				sAuxString = NumberFormatInfo.CurrentInfo.PositiveInfinitySymbol _
				OrElse sAuxString = NumberFormatInfo.CurrentInfo.NegativeInfinitySymbol _
				OrElse sAuxString = NumberFormatInfo.CurrentInfo.NaNSymbol _
			 Then
			Else
				Return sAuxString
			End If

			sAuxString = ""
			Throw New Exception("Out of range number: " & sAuxString)
		Catch ex As Exception
			Throw ex
		End Try
	End Function
#End Region

#Region "Funciones graficas"

    ' ver si las impresoras están configuradas para saber si podemos imprimir
    Public Shared Function PrintersAvailable() As Boolean
        Try
            If PrinterSettings.InstalledPrinters.Count = 0 Then
                PrintersAvailable = False
            Else
                PrintersAvailable = True
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Shared Function FormCapture( _
        ByVal iHandleForm As IntPtr, _
        ByVal iWidth As Integer, _
        ByVal iHeight As Integer) As Image

        Const cmtThisMethod As String = "FormCapture"

        Dim iHandleSource As IntPtr
        Dim oDestGraphics As Graphics = Nothing
        Dim oSourceGraphics As Graphics = Nothing
        Dim iHandleDest As IntPtr
        Dim oFormBitmap As Image = Nothing

        Try
            ' Obtener el Graphics del formulario
            oDestGraphics = Graphics.FromHwnd(iHandleForm)

            If iWidth > 0 And iHeight > 0 Then
                oFormBitmap = New Bitmap(iWidth, iHeight, oDestGraphics)
                iHandleSource = oDestGraphics.GetHdc()

                oSourceGraphics = Graphics.FromImage(oFormBitmap)
                iHandleDest = oSourceGraphics.GetHdc()

                BitBlt(iHandleDest, 0, 0, iWidth, iHeight, iHandleSource, 0, 0, SRC_COPY)

            End If

            Return oFormBitmap
        Catch ex As Exception
            Throw ex
        Finally
            If Not oDestGraphics Is Nothing Then
                oDestGraphics.ReleaseHdc(iHandleSource)
                oDestGraphics.Dispose()
                oDestGraphics = Nothing
            End If
            If Not oSourceGraphics Is Nothing Then
                oSourceGraphics.ReleaseHdc(iHandleDest)
                oSourceGraphics.Dispose()
                oSourceGraphics = Nothing
            End If

        End Try

    End Function
#End Region

#Region "Funciones con fechas"
	Public Shared Function CompareDatesInSeconds(ByVal dt1 As DateTime, ByVal dt2 As DateTime) As Integer
		' ********************************************************************
		Const cmtThisMethod As String = "CompareDatesInSeconds"
		' ********************************************************************
		' La función devuelve 0 si las fechas son iguales
		' Devuelve 1 si la primera fecha es mayor que la segunda
		' Devuelve -1 si la primera fecha es menor que la segunda


		Dim iYear1, iYear2, iMonth1, iMonth2, iDay1, iDay2 As Integer
		Dim iHour1, iHour2, iMin1, iMin2, iSec1, iSec2 As Integer

		Dim iResult As Integer

		Try
			iYear1 = dt1.Year
			iMonth1 = dt1.Month
			iDay1 = dt1.Day
			iHour1 = dt1.Hour
			iMin1 = dt1.Minute
			iSec1 = dt1.Second

			iYear2 = dt2.Year
			iMonth2 = dt2.Month
			iDay2 = dt2.Day
			iHour2 = dt2.Hour
			iMin2 = dt2.Minute
			iSec2 = dt2.Second

			' Se compara la fecha por los años para saber si es menor o mayor
			If iYear1 > iYear2 Then
				iResult = 1
			ElseIf iYear1 < iYear2 Then
				iResult = -1
			ElseIf iMonth1 > iMonth2 Then
				iResult = 1
			ElseIf iMonth1 < iMonth2 Then
				iResult = -1
			ElseIf iDay1 > iDay2 Then
				iResult = 1
			ElseIf iDay1 < iDay2 Then
				iResult = -1
			ElseIf iHour1 > iHour2 Then
				iResult = 1
			ElseIf iHour1 < iHour2 Then
				iResult = -1
			ElseIf iMin1 > iMin2 Then
				iResult = 1
			ElseIf iMin1 < iMin2 Then
				iResult = -1
			ElseIf iSec1 > iSec2 Then
				iResult = 1
			ElseIf iSec1 < iSec2 Then
				iResult = -1
			Else
				iResult = 0
			End If


			Return iResult
		Catch ex As Exception

			Throw ex
		End Try
	End Function
#End Region

#Region "Funciones politopos"
	' Función para generar hashes de contraseñas
	Public Shared Function GeneraHash(ByVal sEntrada As String) As String
		Const cmtThisMethod As String = "GeneraHash"
		Dim byteValueToHash() As Byte
		Dim oSHA512Engine As System.Security.Cryptography.SHA512Managed
		Dim byteArrayHash() As Byte
		Dim sHash As String

		Try
			' Créate the value to hash
			byteValueToHash = System.Text.Encoding.UTF8.GetBytes(sEntrada)
			' Create a new instance of the SHA512 object.
			oSHA512Engine = New System.Security.Cryptography.SHA512Managed()

			' Get the hash value of the string.
			byteArrayHash = oSHA512Engine.ComputeHash(byteValueToHash)

			' Convirtiendo a cadena
			sHash = BitConverter.ToString(byteArrayHash)
			sHash = Replace(sHash, "-", "")

			Return sHash
		Catch ex As Exception
			Throw ex
		Finally
			' Frees resources
			byteValueToHash = Nothing
			If oSHA512Engine IsNot Nothing Then oSHA512Engine.Clear()
			oSHA512Engine = Nothing
		End Try
	End Function

	' Estas funciones permiten sumar o restar una misma cantidad a cada uno de los valores
	' RGB de un color (para ganar luminosidad o restarsela).
	Public Shared Function ColorStringToRGB(ByVal sColorRGB As String) As Color
		Dim iR As Integer
		Dim iG As Integer
		Dim iB As Integer

		Try
			iR = CType(sColorRGB.Split(","c)(0), Integer)
			iG = CType(sColorRGB.Split(","c)(1), Integer)
			iB = CType(sColorRGB.Split(","c)(2), Integer)

			If iR > 255 Then iR = 255
			If iR < 0 Then iR = 0
			If iG > 255 Then iG = 255
			If iG < 0 Then iG = 0
			If iB > 255 Then iB = 255
			If iB < 0 Then iB = 0

			Return Color.FromArgb(iR, iG, iB)
		Catch
		End Try
	End Function

	Public Shared Function RGBToColorString(ByVal ColorRGB As Color) As String
		Dim iR As Integer
		Dim iG As Integer
		Dim iB As Integer

		Try
			iR = ColorRGB.R
			iG = ColorRGB.G
			iB = ColorRGB.B

			Return iR & "," & iG & "," & iB
		Catch
		End Try
	End Function

	Public Shared Function SumaColor( _
		ByVal [Color] As Color, _
		ByVal iColor As Integer _
	) As Color

		Try
			Dim byR As Byte
			Dim byG As Byte
			Dim byB As Byte

			If iColor > 0 Then
				byR = CType(IIf(([Color].R + iColor) < 255, [Color].R + iColor, 255), Byte)
				byG = CType(IIf(([Color].G + iColor) < 255, [Color].G + iColor, 255), Byte)
				byB = CType(IIf(([Color].B + iColor) < 255, [Color].B + iColor, 255), Byte)


			Else
				byR = CType(IIf(([Color].R + iColor) > 0, [Color].R + iColor, 0), Byte)
				byG = CType(IIf(([Color].G + iColor) > 0, [Color].G + iColor, 0), Byte)
				byB = CType(IIf(([Color].B + iColor) > 0, [Color].B + iColor, 0), Byte)


			End If

			Return System.Drawing.Color.FromArgb(byR, byG, byB)
		Catch
		End Try
	End Function


    ' ********************************************************************************
    ' * Name:	       CompruebaFormatoNumerico
    ' * Description:  Comprueba si una entrada sigue el formato numérico decimal
    ' *               
    ' * Arguments:    No tiene argumentos
    ' *               
    ' * Returns:      True si el formato es numérico. 
    ' *               False si no lo es.
    ' *               
    ' * History:      16/07/2009
    ' *               
    ' ********************************************************************************
    Public Shared Function CompruebaFormatoNumerico() As Boolean
        Const cmtThisMethod As String = "CompruebaFormatoNumerico"
        Dim cadena As String = Nothing
        Dim sAux As String
        Try
            Dim dDouble As Double

            dDouble = 0
            sAux = FormatCurrency(dDouble, 2, TriState.True, TriState.False, TriState.True)

            ' Primero comprobamos que no haya símbolo de moneda y lo eliminamos si est
            If sAux.IndexOf("€") <> -1 Then
                cadena = sAux.Substring(0, sAux.Length - 1)
                cadena = cadena.Trim
            End If

            ' Antes de comprobar el formato, comprobamos que no haya campo vacio
            If cadena <> "" AndAlso cadena.IndexOf(",") <> -1 Then
                ' Segundo comprobamos que no tenga caracteres alfabéticos (sino sería una fecha)
                If IsNumeric(cadena) Then
                    ' Si cumple este requisito, lo último que hay que comprobar es que lo que
                    ' ha introducido el usuario no sea solo una barra(no tendría patrón de fecha).
                    Dim objValidation As New RegExpValidation()
                    If objValidation.Validate(cadena, RegExpValidation.TypeValidation.FloatingPointNumber) Then
                        Try
                            dDouble = Double.Parse(cadena)
                            objValidation = Nothing
                            Return True
                        Catch ex As Exception
                            Return False
                        End Try
                    Else
                        objValidation = Nothing
                        Return False
                    End If

                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Devuelve el número de caracteres iniciales en una cadena
    ''' </summary>
    ''' <param name="sTexto"></param>
    ''' <returns>Devuelve el número de caracteres que conforman las palabras
    ''' de un texto que comienzan por mayúscula, eliminando símbolos ("_" porque podrían ser códigos,
    ''' "(" porque puede ser codigo,")" porque se puede romper maquina de estados de hospitalización,produccion)
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function NumeroCaracteresLargosEnTexto(ByVal sTexto As String) As Integer
        Dim iInicial As Integer
        Dim iCaracteres As Integer
        Dim sCadena As String


        Try
            If Not sTexto Is Nothing Then

                sCadena = sTexto
                Do While sCadena <> ""
                    ' Se cuentan los símbolos "_", "(", ")" y las letras mayúsculas
                    If _
                        sCadena.Substring(0, 1) = "_" _
                        Or sCadena.Substring(0, 1) = "(" _
                        Or sCadena.Substring(0, 1) = ")" _
                        Or _
                        (Char.IsLetter(sCadena, 0) AndAlso sCadena.Substring(0, 1) = sCadena.Substring(0, 1).ToUpper) _
                    Then
                        iCaracteres += 1
                    End If

                    iInicial += 1

                    ' Siguiente carácter
                    sCadena = sTexto.Substring(iInicial)
                Loop

            End If

            Return iCaracteres
        Catch
            'No hacemos traza en este método
        End Try

    End Function

    ''' <summary>
    ''' Da una cadena aleatoria de letras minusculas de iNumeroCaracteres
    ''' </summary>
    ''' <param name="iNumeroCaracteres"></param>
    ''' <returns>
    ''' Cadena aleatoria de letras minusculas de iNumeroCaracteres
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function CadenaAleatoria(ByVal iNumeroCaracteres As Integer) As String
        'Creamos el objeto generador de numeros aleatorios
        Dim cadena As String = ""
        Dim iContador As Integer

        Try
            If iNumeroCaracteres > 0 Then

                Dim ObjetoRand As New Random(Guid.NewGuid().GetHashCode())
                For iContador = 0 To iNumeroCaracteres - 1
                    'Con el metodo rnd.Next obtenemos un numero, de los del rango que le especifiquemos
                    cadena = cadena & Chr(ObjetoRand.Next(97, 123))
                Next
            Else
                cadena = "error"
            End If

        Catch
        End Try
        Return cadena
    End Function


    ''' <summary>
    ''' Crea un archivo temporal con el pdf que se pase
    ''' </summary>
    ''' <param name="odatos">Array de bytes con el pdf</param>
    ''' <returns>El string con la ruta temporal del archivo creado</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPdfFromBytes(ByVal odatos() As Byte, Optional ByVal sRutaArchivo As String = "") As String
        Dim oFile As FileStream

        Try

            If sRutaArchivo = "" Then
                sRutaArchivo = GetRutaArchivoTemporal()
            End If
            If Not odatos Is Nothing Then
                oFile = New FileStream(sRutaArchivo, FileMode.Create, FileAccess.Write)
                oFile.Write(odatos, 0, odatos.Length)
                oFile.Close()
            End If

            Return sRutaArchivo
        Catch ex As Exception
            Throw ex
        Finally
            If oFile IsNot Nothing Then oFile.Close()
        End Try
    End Function

    Private Shared Function GetRutaArchivoTemporal() As String

        Dim oFechaActual As DateTime
        Dim sRutaDirectorioEliminar As String
        Dim sNombreArchivo As String

        Try
            sRutaDirectorioEliminar = IOUtils.GetAbsoluteDirectoryFromRelativePathInConfig("CompressionPath")

            sRutaDirectorioEliminar = Path.Combine(sRutaDirectorioEliminar, "Eliminar")
            If Not Directory.Exists(sRutaDirectorioEliminar) Then
                Directory.CreateDirectory(sRutaDirectorioEliminar)
            End If

            oFechaActual = Now
            sNombreArchivo = oFechaActual.Year & oFechaActual.Month & oFechaActual.Day & oFechaActual.Hour _
                            & oFechaActual.Minute & oFechaActual.Second & oFechaActual.Millisecond & GetAleatorio(4) & ".pdf"


            sRutaDirectorioEliminar = Path.Combine(sRutaDirectorioEliminar, sNombreArchivo)

            Return sRutaDirectorioEliminar
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Shared Function GetAleatorio(ByVal iNumBytes As Integer) As String
        Dim iValMin As Integer
        Dim iValMax As Integer
        Dim iValAleatorio As Integer
        Dim sDevolver As String

        Try
            Randomize()
            iValMin = CInt(16 ^ (iNumBytes - 1))
            iValMax = CInt(16 ^ iNumBytes - 1)

            iValAleatorio = CInt(Int((iValMin - iValMax) * Rnd() + iValMax))

            sDevolver = Hex(iValAleatorio)
            Return sDevolver
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Shared Sub CrearElementoXML(ByRef xml As System.Xml.XmlDocument, ByRef xmlRaiz As System.Xml.XmlElement, _
                                       ByVal sElemento As String, ByVal sValor As String)

        Dim xmlElem As System.Xml.XmlElement

        Try
            xmlElem = xml.CreateElement(sElemento)
            xmlElem.InnerText = sValor
            xmlRaiz.AppendChild(xmlElem)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Devuelve el array de bytes de un PDF
    ''' </summary>
    ''' <param name="sRutaArchivo">Ruta del archivo</param>
    ''' <returns>Los bytes de un archivo si existe o nothing en caso de que no</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBytesFromPdf(ByVal sRutaArchivo As String) As Byte()

        Dim oFile As FileStream
        Dim oBytes() As Byte

        If File.Exists(sRutaArchivo) Then
            oFile = New FileStream(sRutaArchivo, FileMode.Open, FileAccess.Read)
            Try
                ReDim oBytes(CType(oFile.Length - 1, Integer))

                oFile.Read(oBytes, 0, CType(oFile.Length, Integer))
            Finally
                oFile.Close()
            End Try
            Return oBytes
        Else
            Return Nothing
        End If

    End Function
End Class
