' Serves the barcode reading settings for materials as a small JSON endpoint, choosing its work
' from the "action" request parameter. Page_Load opens one MySQL connection through CDBUtil and
' passes it to whichever handler runs, then closes it in a Finally block. LoadBarcodeSetting reads
' the settings table and writes its values as JSON. SaveConfigMaterialBarcode writes the posted
' values to that table, then echoes them back in the same JSON shape. Both handlers use the same
' key spellings, so a client can read either reply with one parser.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Data

Partial Class PromiseData_PreferenceData
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each request runs at most one handler, and a missing or unknown action writes nothing to the
    ''' response.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objCn As MySqlConnection
        Dim objDB As New CDBUtil
        ' The connection is opened before the Try, so the Finally block closes it on every path,
        ' including when a handler or a CInt conversion throws.
        objCn = objDB.EstablishConnection()
        Dim materialCodeStartPosition As Integer
        Dim materialCodeNoDigit As Integer
        Dim amountStartPosition As Integer
        Dim amountNoDigit As Integer
        Dim noDecimalForAmount As Integer
        Dim priceStartPosition As Integer
        Dim priceNoDigit As Integer
        Dim noDecimalForPrice As Integer
        Dim isTotalPriceInCode As Integer
        Dim strAction As String
        Try
            strAction = Request.Params.Item("action")
            If strAction = "LoadBarcodeSetting" Then
                LoadBarcodeSetting(objDB, objCn)
            ElseIf strAction = "SaveConfigBarcode" Then
                ' Every setting starts at zero, so any parameter that is missing or not numeric is
                ' saved as 0 rather than kept from the stored row.
                materialCodeStartPosition = 0
                materialCodeNoDigit = 0
                amountStartPosition = 0
                amountNoDigit = 0
                noDecimalForAmount = 0
                priceStartPosition = 0
                priceNoDigit = 0
                noDecimalForPrice = 0
                isTotalPriceInCode = 0
                ' IsNumeric screens out missing and non-numeric values. CInt then rounds to the
                ' nearest even integer, so "2.5" becomes 2 and "3.5" becomes 4. A numeric string
                ' too large for Integer makes CInt throw an overflow error before anything is
                ' saved.
                If IsNumeric(Request.Params("mcPosition")) Then
                    materialCodeStartPosition = CInt(Request.Params("mcPosition"))
                End If

                If IsNumeric(Request.Params("mcDegit")) Then
                    materialCodeNoDigit = CInt(Request.Params("mcDegit"))
                End If

                If IsNumeric(Request.Params("maPosition")) Then
                    amountStartPosition = CInt(Request.Params("maPosition"))
                End If

                If IsNumeric(Request.Params("maDegit")) Then
                    amountNoDigit = CInt(Request.Params("maDegit"))
                End If

                If IsNumeric(Request.Params("maDecimal")) Then
                    noDecimalForAmount = CInt(Request.Params("maDecimal"))
                End If

                If IsNumeric(Request.Params("mpPosition")) Then
                    priceStartPosition = CInt(Request.Params("mpPosition"))
                End If

                If IsNumeric(Request.Params("mpDegit")) Then
                    priceNoDigit = CInt(Request.Params("mpDegit"))
                End If

                If IsNumeric(Request.Params("mpDecimal")) Then
                    noDecimalForPrice = CInt(Request.Params("mpDecimal"))
                End If

                If IsNumeric(Request.Params("pricePerUnit")) Then
                    isTotalPriceInCode = CInt(Request.Params("pricePerUnit"))
                End If

                SaveConfigMaterialBarcode(objDB, objCn, materialCodeStartPosition, materialCodeNoDigit, amountStartPosition, amountNoDigit, noDecimalForAmount, priceStartPosition, priceNoDigit, noDecimalForPrice, isTotalPriceInCode)

            End If
        Finally
            objCn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Upserts the single settings record and replies with the values it was given. It does not
    ''' read them back from the table.
    ''' </summary>
    Public Function SaveConfigMaterialBarcode(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection,
                                        ByVal materialCodeStartPosition As Integer, materialCodeNoDigit As Integer,
                                        amountStartPosition As Integer, amountNoDigit As Integer, noDecimalForAmount As Integer, priceStartPosition As Integer, priceNoDigit As Integer, noDecimalForPrice As Integer, ByVal isTotalPriceInCode As Integer) As Boolean
        Dim dt As DataTable
        Dim str As String
        Dim strSQL As String = ""
        ' The whole table is read only to learn whether any row exists, which decides between
        ' update and insert.
        dt = objDB.List("select * from materialbarcodereadingsetting", objCnn)
        If dt.Rows.Count > 0 Then
            ' The update has no WHERE clause, so it writes these values into every row of the
            ' table. The values are Integers, so the concatenated SQL holds only digits and an
            ' optional minus sign.
            strSQL = "update materialbarcodereadingsetting set materialcodestartposition=" & materialCodeStartPosition & ",MaterialCodeNoDigit=" &
                materialCodeNoDigit & ",amountstartposition=" & amountStartPosition & ",amountnodigit=" & amountNoDigit & ",nodecimalforamount=" & noDecimalForAmount & ",pricestartposition=" & priceStartPosition & ",pricenodigit=" &
                priceNoDigit & ",NoDecimalForPrice=" & noDecimalForPrice & ",istotalpriceincode=" & isTotalPriceInCode
            objDB.sqlExecute(strSQL, objCnn)

        Else
            ' The first save creates the row with the fixed id 1.
            strSQL = "insert into materialbarcodereadingsetting(id,materialcodestartposition,MaterialCodeNoDigit,amountstartposition,amountnodigit,nodecimalforamount,pricestartposition,pricenodigit,NoDecimalForPrice,istotalpriceincode)"
            strSQL = strSQL & "values (1," & materialCodeStartPosition & "," & materialCodeNoDigit & "," & amountStartPosition & "," &
                amountNoDigit & "," & noDecimalForAmount & "," & priceStartPosition & "," & priceNoDigit & "," & noDecimalForPrice & "," & isTotalPriceInCode & ");"
            objDB.sqlExecute(strSQL, objCnn)

        End If


        ' The reply builds JSON by hand and quotes every number as a string. The keys
        ' "materailcodenodigit" and "nodecemalforprice" are spelled exactly as LoadBarcodeSetting
        ' writes them.
        str = ""
        str = str & "{""materialcodestartposition"":""" & materialCodeStartPosition & ""","
        str = str & """materailcodenodigit"":""" & materialCodeNoDigit & ""","
        str = str & """amountstartposition"":""" & amountStartPosition & ""","
        str = str & """amountnodigit"":""" & amountNoDigit & ""","
        str = str & """nodecimalforamount"":""" & noDecimalForAmount & ""","

        str = str & """pricestartposition"":""" & priceStartPosition & ""","
        str = str & """pricenodigit"":""" & priceNoDigit & ""","
        str = str & """nodecemalforprice"":""" & noDecimalForPrice & ""","

        str = str & """istotalpriceincode"":""" & isTotalPriceInCode & """}"
        ' Unlike LoadBarcodeSetting, this handler does not clear the response before writing.
        Response.Write(str)
    End Function

    ''' <summary>
    ''' Writes the stored settings as one JSON object, or fixed defaults when the table is empty. It
    ''' does not change the table.
    ''' </summary>
    Public Function LoadBarcodeSetting(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim dt As DataTable
        Dim str As String
        dt = objDB.List("select * from materialbarcodereadingsetting", objCnn)


        str = ""
        ' Clearing the buffered response first drops any page output, so the body holds only the
        ' JSON.
        Response.Clear()
        If dt.Rows.Count > 0 Then

            ' Only the first row is used. Column values are inserted between quotes as they are,
            ' so every field arrives as a JSON string.
            str = str & "{""materialcodestartposition"":""" & dt.Rows(0)("materialcodestartposition") & ""","
            str = str & """materailcodenodigit"":""" & dt.Rows(0)("MaterialCodeNoDigit") & ""","
            str = str & """amountstartposition"":""" & dt.Rows(0)("amountstartposition") & ""","
            str = str & """amountnodigit"":""" & dt.Rows(0)("amountnodigit") & ""","
            str = str & """nodecimalforamount"":""" & dt.Rows(0)("nodecimalforamount") & ""","

            str = str & """pricestartposition"":""" & dt.Rows(0)("pricestartposition") & ""","
            str = str & """pricenodigit"":""" & dt.Rows(0)("pricenodigit") & ""","
            str = str & """nodecemalforprice"":""" & dt.Rows(0)("NoDecimalForPrice") & ""","

            str = str & """istotalpriceincode"":""" & dt.Rows(0)("istotalpriceincode") & """}"
        Else
            ' With no saved row, the defaults are a material code start position of 1,
            ' istotalpriceincode of 1, and 0 for every other field.
            str = str & "{""materialcodestartposition"":""1"","
            str = str & """materailcodenodigit"":""0"","
            str = str & """amountstartposition"":""0"","
            str = str & """amountnodigit"":""0"","
            str = str & """nodecimalforamount"":""0"","

            str = str & """pricestartposition"":""0"","
            str = str & """pricenodigit"":""0"","
            str = str & """nodecemalforprice"":""0"","

            str = str & """istotalpriceincode"":""1""}"
        End If


        Response.Write(str)

    End Function

End Class
