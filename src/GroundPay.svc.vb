' Exposes a WCF service of five operations, each taking one tokenized parameter string and
' returning a JSON body as a Stream. The first two pass that string to GroundPayAPI as received;
' the other three decrypt it with ProjectTools.DecryptParamsDataByAES256 and split it on "[$]"
' into positional fields before calling the API. Each operation writes its result into a
' MemoryStream, flushes it, sets the JSON content type and rewinds the stream. API and parsing
' failures are caught and answered as {"error": "<message>"}. LogToFile records the input and the
' ProjectTools.Encrypt form of each answer in a folder per customer code and day under the LogPath
' setting, and a shared lock makes those writes happen one at a time.
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Web

Imports log4net
Imports Newtonsoft.Json
Imports System.Configuration

Imports System.ServiceModel.Activation

''' <summary>
''' AspNetCompatibilityRequirements set to Allowed lets the service run with ASP.NET compatibility
''' mode on or off on the host.
''' </summary>
<ServiceContract(Namespace:="")>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Allowed)>
Public Class GroundPay

    Private Shared ReadOnly log As ILog = LogManager.GetLogger(Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Shared across all instances and requests, so LogToFile calls from concurrent requests write
    ''' one at a time, even when they run on separate service instances.
    ''' </summary>
    Private Shared ReadOnly LogFileLock As New Object()


    <OperationContract()>
    Function GetAuthenticationKey(ByVal TokenizedParams As String) As Stream

        Dim resultStr As String = "{}"

        Dim memoryStream As New MemoryStream()
        ' The writer is flushed rather than disposed, because disposing a StreamWriter closes the
        ' MemoryStream it wraps, and that stream must stay open for WCF to read after the method
        ' returns.
        Dim writer As New StreamWriter(memoryStream)
        ' Stays empty in this operation, so LogToFile puts its file directly in the date folder
        ' under LogPath, since Path.Combine skips the empty segment.
        Dim sCustCode As String = ""

        Try

            ' The raw tokenized string goes to GroundPayAPI unchanged, along with an empty second
            ' argument, and the result becomes the response body as it is.
            resultStr = GroundPayAPI.GetAuthenticationKey(TokenizedParams, "")

        Catch Exp As WebException


            ' A WebException that has a response carries the remote server's error body, which is
            ' read whole and returned inside the error JSON; without a response, for example on a
            ' timeout, only the exception message is available.
            If Exp.Response IsNot Nothing Then
                Using responseStream As Stream = Exp.Response.GetResponseStream()
                    Using reader As New StreamReader(responseStream)
                        Dim errorResponse As String = reader.ReadToEnd()

                        ' JsonConvert.ToString quotes and escapes the text, so a body such as bad
                        ' "id" becomes {"error": "bad \"id\""} and the JSON stays valid.
                        resultStr = "{""error"": " & JsonConvert.ToString(errorResponse) & "}"
                    End Using
                End Using
            Else
                resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"
            End If

        Catch Exp As Exception
            resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"

        End Try
        ' This runs after the Try, so failed calls are written to the log file as well; the answer
        ' passes through ProjectTools.Encrypt before logging, while TokenizedParams is logged as
        ' received.
        LogToFile("GetAuthenticationKey", sCustCode, TokenizedParams, ProjectTools.Encrypt(resultStr, False))

        ' An empty answer stream makes the host fail, so a failed call answers "{}".
        writer.Write(If(resultStr = "", "{}", resultStr))


        writer.Flush()
        WebOperationContext.Current.OutgoingResponse.ContentType = "application/json; charset=utf-8"

        ' Rewinds the stream so WCF reads the body from the start; if it were left at the end, the
        ' client would get an empty response.
        memoryStream.Position = 0
        Return memoryStream

    End Function

    <OperationContract()>
    Function GetTokenByhostedPaymentsAccountId(ByVal TokenizedParams As String) As Stream

        Dim resultStr As String = "{}"
        Dim memoryStream As New MemoryStream()
        Dim writer As New StreamWriter(memoryStream)
        Dim sCustCode As String = ""
        Try

            ' Same flow as GetAuthenticationKey, with an extra 0 passed to the API.
            resultStr = GroundPayAPI.GetTokenByhostedPaymentsAccountId(TokenizedParams, "", 0)
        Catch Exp As WebException

            If Exp.Response IsNot Nothing Then
                Using responseStream As Stream = Exp.Response.GetResponseStream()
                    Using reader As New StreamReader(responseStream)
                        Dim errorResponse As String = reader.ReadToEnd()

                        resultStr = "{""error"": " & JsonConvert.ToString(errorResponse) & "}"
                    End Using
                End Using
            Else
                resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"
            End If

        Catch Exp As Exception
            resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"

        End Try

        LogToFile("GetTokenByhostedPaymentsAccountId", sCustCode, TokenizedParams, ProjectTools.Encrypt(resultStr, False))
        writer.Write(If(resultStr = "", "{}", resultStr))

        writer.Flush()

        WebOperationContext.Current.OutgoingResponse.ContentType = "application/json; charset=utf-8"
        memoryStream.Position = 0
        Return memoryStream
    End Function

    <OperationContract()>
    Function ProcessGetClearTextToken(ByVal TokenizedParams As String) As Stream
        Dim resultStr As String = "{}"
        Dim memoryStream As New MemoryStream()
        Dim writer As New StreamWriter(memoryStream)
        Try


            Dim param As String = ProjectTools.DecryptParamsDataByAES256(TokenizedParams, "", True)

            ' Appending eight separators guarantees at least nine elements, so indexes 0 to 8
            ' exist even when fields are missing. For example, "C1[$]Jo" gives ten elements, and
            ' listParams(8), read as the customer code, is empty.
            Dim listParams() As String = Split(param & "[$][$][$][$][$][$][$][$]", "[$]")
            Dim sCustCode As String = listParams(8)
            Dim sCustomerID As String = listParams(0)
            Dim sCardHolder As String = listParams(1)
            Dim sCardNumber As String = listParams(2)

            ' Field 3 is the CVV and field 4 the expiry date, so the sender must put the CVV
            ' before the expiry date, even though the API call takes them the other way round.
            Dim sExpDate As String = listParams(4)
            Dim sCVV As String = listParams(3)
            Dim sStreet As String = listParams(5)
            Dim sZip As String = listParams(6)
            Dim sOwnerID As String = listParams(7)
            resultStr = GroundPayAPI.GetClearTextToken(sCustCode, sCustomerID, sCardHolder, sCardNumber, sExpDate, sCVV, sStreet, sZip, sOwnerID)

            log.Info("resultStr: " & ProjectTools.Encrypt(resultStr, False))
            ' Here logging sits inside the Try, so a failed call reaches log4net but writes no log
            ' file; the folder comes from field 8 rather than an empty code.
            LogToFile("ProcessGetClearTextToken", sCustCode, TokenizedParams, ProjectTools.Encrypt(resultStr, False))
        Catch Exp As Exception
            log.Error(Exp)
            resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"
        End Try
        writer.Write(resultStr)


        writer.Flush()
        WebOperationContext.Current.OutgoingResponse.ContentType = "application/json; charset=utf-8"
        memoryStream.Position = 0

        Return memoryStream
    End Function

    <OperationContract()>
    Function PreAuthByHostedPaymentsAccountId(ByVal TokenizedParams As String) As Stream
        Dim resultStr As String = "{}"
        Dim memoryStream As New MemoryStream()
        Dim writer As New StreamWriter(memoryStream)
        Try

            Dim param As String = ProjectTools.DecryptParamsDataByAES256(TokenizedParams, "", True)
            ' Sixteen padding separators give at least seventeen elements, more than the nine
            ' positions read, so short input yields empty fields instead of an index error.
            Dim listParams() As String = Split(param & "[$][$][$][$][$][$][$][$][$][$][$][$][$][$][$][$]", "[$]")
            Dim sCustCode As String = listParams(0)
            Dim sCustomerID As String = listParams(1)
            Dim sTripID As String = listParams(2)
            Dim hostedPaymentsAccountID As String = listParams(3)
            Dim sStreet As String = listParams(4)
            Dim sZip As String = listParams(5)
            Dim sCountryCode As String = listParams(6)
            Dim sCardHolder As String = listParams(7)
            Dim ownerID As Integer = Utils.ObjectToInteger(listParams(8))
            ' The amount is not taken from the caller. It comes from the PreAuthAmount setting,
            ' with "1.0" passed to Utils.GetConfigKey as the fallback, and is converted to
            ' Decimal.
            Dim amount As Decimal = Utils.ObjectToDec(Utils.GetConfigKey("PreAuthAmount", "1.0"))

            Dim Res As GroundpayResponse = GroundPayAPI.PreAuthByHostedPaymentsAccountId(sCustCode, sCustomerID, sTripID, hostedPaymentsAccountID, amount, sStreet, sZip, sCountryCode, sCardHolder, ownerID)
            ' The response object is serialized with Json.NET, so property names such as
            ' isSuccessful and responseCode, with their casing, become the JSON keys the client
            ' sees.
            resultStr = JsonConvert.SerializeObject(Res)

            log.Info("resultStr: " & ProjectTools.Encrypt(resultStr, False))
            LogToFile("PreAuthByHostedPaymentsAccountId", sCustCode, TokenizedParams, ProjectTools.Encrypt(resultStr, False))
        Catch Exp As Exception
            log.Error(Exp)
            resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"
        End Try
        writer.Write(resultStr)


        writer.Flush()
        WebOperationContext.Current.OutgoingResponse.ContentType = "application/json; charset=utf-8"
        memoryStream.Position = 0
        Return memoryStream


    End Function
    <OperationContract()>
    Function UpdateToken(ByVal TokenizedParams As String) As Stream
        Dim resultStr As String = "{}"

        Dim memoryStream As New MemoryStream()
        Dim writer As New StreamWriter(memoryStream)
        Try

            Dim param As String = ProjectTools.DecryptParamsDataByAES256(TokenizedParams, "", True)
            ' Padding works as in PreAuthByHostedPaymentsAccountId; only eight positions are read.
            Dim listParams() As String = Split(param & "[$][$][$][$][$][$][$][$][$][$][$][$][$][$][$][$]", "[$]")
            Dim sCustCode As String = listParams(0)
            Dim sCustomerID As String = listParams(1)
            Dim tokenID As String = listParams(2)
            Dim expirationMonth As String = listParams(3)
            Dim expirationYear As String = listParams(4)
            Dim sNameOnCard As String = listParams(5)
            Dim sCardStreet As String = listParams(6)
            Dim sCardZip As String = listParams(7)
            ' CInt throws on an empty or non-numeric month or year, for example when those fields
            ' are missing from the input, and the Catch turns that into an error body.
            resultStr = GroundPayAPI.UpdateToken(sCustCode, sCustomerID, tokenID, CInt(expirationMonth), CInt(expirationYear), sNameOnCard, sCardStreet, sCardZip)
            LogToFile("UpdateToken", sCustCode, TokenizedParams, ProjectTools.Encrypt(resultStr, False))
        Catch Exp As Exception
            log.Error(Exp)
            resultStr = "{""error"": " & JsonConvert.ToString(Exp.Message) & "}"
        End Try
        ' Unlike the other operations, WriteLine ends the body with a line break after the JSON.
        writer.WriteLine(resultStr)
        writer.Flush()
        WebOperationContext.Current.OutgoingResponse.ContentType = "application/json; charset=utf-8"
        memoryStream.Position = 0

        Return memoryStream
    End Function


    ''' <summary>
    ''' Appends one block of timestamp, input and response to a text file whose folder and name come
    ''' from the customer code, the operation name and the current local time. Folder creation and
    ''' write failures are logged and swallowed, so they do not change the service answer.
    ''' </summary>
    Private Sub LogToFile(ByVal sFunc As String, ByVal sCustCode As String, ByVal TokenizedParams As String, ByVal jsonResponse As String)

        Dim LogPath As String = ConfigurationManager.AppSettings("LogPath")

        ' For example, LogPath C:\Logs, customer C1 and operation UpdateToken at 14:05:09 give the
        ' file C:\Logs\C1\<MMddyyyy>\UpdateToken_<MMddyyyy>140509.txt.
        Dim folderPath As String = Path.Combine(LogPath, sCustCode, DateTime.Now.ToString("MMddyyyy"))
        Dim logFilename As String = sFunc & "_" & DateTime.Now.ToString("MMddyyyyHHmmss") & ".txt"
        Dim logFileAbsolute As String = Path.Combine(folderPath, logFilename)

        Try

            ' Ensure the folder exists
            If Not Directory.Exists(folderPath) Then
                Directory.CreateDirectory(folderPath)
            End If

            ' Create a StreamWriter to write to the log file; calls within the same second share
            ' the file, so one call at a time writes to it.
            SyncLock LogFileLock
                ' True opens the file in append mode, so a second call in the same second adds its
                ' block after the first instead of replacing it.
                Using writer As New StreamWriter(logFileAbsolute, True)

                    writer.WriteLine("Timestamp: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    writer.WriteLine("TokenizedParams: " & TokenizedParams)
                    writer.WriteLine("jsonResponse: " & jsonResponse)

                    ' A line of 50 dashes separates the blocks written to one file.
                    writer.WriteLine(New String("-"c, 50))
                End Using
            End SyncLock
        Catch Exp As Exception
            log.Error(Exp)
        End Try

    End Sub
End Class
