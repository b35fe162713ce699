' Releases a document by running the connector method chosen in setup, filling its parameters from
' the document's values. The connector is created and connected on first use and kept for later
' documents, and is dropped if connecting fails so the next call retries. Each value is decrypted
' when it is stored text, then optionally parsed into a configured type, converted to universal
' time and reformatted before being passed on. Any exception is logged, sent back as an error
' message and returned as an error code, and the logger is closed in every case.
Imports System.Windows.Forms
Imports Galtarix.RENLETEC.ACLicClnt
Imports Galtarix.Torrovio.ConnectorInterface
Imports Galtarix.ReleaseLib
Imports Galtarix.TAPCommon.TAPEncryption
Imports Galtarix.TAPCommon.TAPLib
Imports System.IO
Imports System.Reflection

Partial Public Class Release
    Private _releaseData As IReleaseDataNet
    Private Shared _licClientConnection As ILicClientConnection
    Private _connector As IConnector
    Private _crypto As AscentDataCrypto
    Private _releaseWorkingFolder As String = String.Empty
    Private _config As IConfig = New CaptureConfig()


    Sub New(releaseData As IReleaseDataNet)
        _crypto = New AscentDataCrypto(releaseData)
        _releaseData = releaseData
    End Sub

    Public Function ReleaseDoc(ByVal releaseData As IReleaseDataNet) As KfxReturnValue
        Try
            Me._releaseData = releaseData
            '
            ' Get connection information and initialize Torrovio web serivces
            '
            Me.GetDestinationData()
            '
            ' Upload the document
            '
            Return Me.UploadDocument()
        Catch ex As Exception
            Logger.Log(ex.Message, False, Logger.TraceLevel.ERROR)
            _releaseData.SendMessage(ex.Message, 0, KfxInfoReturnValue.KFXINFO_ERROR)
            Return KfxReturnValue.KfxRET_ERROR '-1
        Finally
            Logger.Close()
        End Try
    End Function

    Private Sub GetDestinationData()
        If _connector Is Nothing Then
            ' open connection to Torrovio server
            _connector = New Connector.Connector
            _connector.Config.Debug = _config.Debug
            ' Each new connection writes debug output to its own folder named by the time it was
            ' opened.
            _connector.Config.DebugFolder = Path.Combine(_config.DebugFolder, DateTime.Now.ToString("yyyMMdd-HHmmss.fff"))
            _connector.Config.MaxRetries = _config.MaxRetries
            _connector.Config.RequestTimeoutSeconds = _config.RequestTimeoutSeconds
            Try
                _connector.Connect(_releaseData.UserName, _releaseData.Password, _releaseData.ConnectString)
            Catch
                ' Dropped so that the next document connects again.
                _connector = Nothing
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs the method saved by the setup with the document's values: each parameter takes the
    ''' values whose destination is its name, in their order, so the rows of a table element
    ''' ("Element().Member") go to their row index.
    ''' </summary>
    Private Function UploadDocument() As KfxReturnValue
        ' Looks the method up by the name saved by setup, so a method renamed or removed since
        ' setup makes this lookup fail and the document errors.
        Dim method = _connector.GetMethods()(CustomPropsUtil.ReadCustomProperty(_releaseData.CustomProperties, "MethodName"))
        For Each param In method.Parameters
            Dim index = 0
            For Each captureValue In _releaseData.Values.Where(Function(v) v.Destination = param.Name)
                ' The index restarts at 0 for each parameter, so the third value for one parameter
                ' goes to index 2.
                param.SetValue(GetValue(captureValue), index)
                index += 1
            Next
        Next
        method.Execute()
        Return KfxReturnValue.KFX_SUCCESS
    End Function

    ''' <summary>
    ''' Chooses a type from config by destination name first, then by the data type's enum name;
    ''' without a type the decrypted or raw text is returned unchanged.
    ''' </summary>
    Private Function GetValue(captureValue As IValue) As String
        Dim value As String

        If captureValue.SourceType = KfxLinkSourceType.KfxLinkSourceText Then
            value = DecryptString(captureValue.Value)
        Else
            value = captureValue.Value
        End If

        Dim managedTypeName As String = Nothing
        Dim dataTypeInfo = _config.GetDataTypeConfigByFieldName(captureValue.Destination)

        If dataTypeInfo Is Nothing Then
            dataTypeInfo = _config.GetDataTypeConfigByType(System.Enum.GetName((captureValue.DataType).GetType, captureValue.DataType))
        End If

        If dataTypeInfo IsNot Nothing Then
            managedTypeName = dataTypeInfo.ManagedTypeName
        End If

        If managedTypeName IsNot Nothing Then
            Dim managedVal = Activator.CreateInstance(Type.GetType(managedTypeName))
            Dim mType = managedVal.GetType
            Dim info = mType.GetMethod("TryParse", New Type() {value.GetType(), managedVal.GetType.MakeByRefType()})
            Dim prm As Object() = {value, managedVal}

            ' When TryParse fails the text is returned as it came in; for example "12.50" with a
            ' decimal type and format "F3" becomes "12.500".
            If info.Invoke(Nothing, prm) Then
                managedVal = prm(1)

                If dataTypeInfo IsNot Nothing Then
                    If dataTypeInfo.ToUniversal Then
                        ' Only types that have ToUniversalTime are converted; others keep their
                        ' parsed value.
                        Dim toUniversal = managedVal.GetType.GetMethod("ToUniversalTime")
                        If toUniversal IsNot Nothing Then
                            managedVal = toUniversal.Invoke(managedVal, Nothing)
                            value = managedVal.ToString()
                        End If
                    End If

                    Dim format = dataTypeInfo.Format

                    If Not String.IsNullOrEmpty(format) Then
                        Dim toStr = managedVal.GetType.GetMethod("ToString", New Type() {format.GetType})
                        value = toStr.Invoke(managedVal, New Object() {format}).ToString
                    End If
                End If
            End If
        End If

        Return value
    End Function

    ''' <summary>
    ''' Only values carrying the "\r\r" prefix are decrypted; text saved with braces was never
    ''' encrypted and passes through.
    ''' </summary>
    Private Function DecryptString(valueString As String) As String
        If valueString.StartsWith("\r\r") Then
            Return _crypto.Decrypt(valueString.Substring("\r\r".Length))
        End If
        Return valueString
    End Function

End Class
