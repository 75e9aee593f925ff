' Holds shared connection settings and image helpers for the terminal data layer. Callers set
' DefaultConnectionString, DataBaseType and related flags, and CheckDB then reads them to decide
' whether to run SQLUpdater.RunUpdate. A shared flag guarded by a mutex makes that decision happen
' once per process. GetImageStream turns a byte-array column of a DataRow into a rewound
' MemoryStream, which GetBitmap and GetIcon decode. BitmapToPngBytes and IconToBytes convert
' images back into bytes. Errors in these helpers give Nothing or an empty array rather than
' exceptions.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Data.SqlClient
Imports System.Threading
Imports App.Scripts

Namespace TORBELIO.Terminal.TerminalData
Public Class Connection


	Public Enum DataBaseTypes
		SQLServer = 1
		SQLCE
	End Enum

	Public Shared Property DataBaseType() As DataBaseTypes
        Get
            Return mDBType
        End Get
        Set(ByVal Value As DataBaseTypes)
            mDBType = Value
        End Set
	End Property
    Private Shared mDBType As DataBaseTypes = DataBaseTypes.SQLServer

	Public Shared Property SQLCEFile() As String = ""

	Public Shared Property AccessKey() As Guid = Guid.Empty

	Public Shared Property DefaultConnectTimeOut() As Integer = 5

    Private Shared sm_DBCheck As Boolean = False

	Public Shared Property ConnectStringIsWebService() As Boolean = False

    Private Shared m_Mutex As New Mutex

	''' <summary>
	''' The result is never Nothing. A null or non-byte-array column gives an empty stream, so
	''' callers check its length rather than the reference.
	''' </summary>
	Friend Shared Function GetImageStream(ByVal DR As DataRow, ByVal idx As Integer) As MemoryStream
		Dim ms As New MemoryStream
		If DR.IsNull(idx) Then Return ms
		Dim abyData() As Byte = TryCast(DR(idx), Byte())
		If abyData Is Nothing Then Return ms
		abyData = CType(DR(idx), Byte())
		ms.Write(abyData, 0, abyData.Length)
		ms.Flush()
		' Write leaves the position at the end, so a decoder reading from here would see zero
		' bytes without this reset.
		ms.Position = 0
		Return ms
	End Function

	''' <summary>
	''' abyData receives the raw column bytes even if decoding later fails. A null column leaves
	''' abyData with length 0 and returns Nothing.
	''' </summary>
	Friend Shared Function GetBitmap(ByVal DR As DataRow, ByVal idx As Integer, ByRef abyData() As Byte) As System.Drawing.Bitmap
		Dim result As System.Drawing.Bitmap = Nothing
		Dim ms As MemoryStream = GetImageStream(DR, idx)
		Try
			If ms Is Nothing Then Return Nothing
			abyData = ms.ToArray()
			' A null column gives an empty stream, so ToArray has length 0, Nothing is returned,
			' and the Finally block still closes the stream.
			If abyData.Length <= 0 Then Return Nothing
			result = New System.Drawing.Bitmap(ms)
			' The bitmap keeps reading from its stream, so the stream stays open with it.
			ms = Nothing
		Catch ex As Exception
			result = Nothing
		Finally
			If ms Is Nothing = False Then
				ms.Close()
				ms.Dispose()
				ms = Nothing
			End If
		End Try
		Return result
	End Function

	''' <summary>
	''' Unlike GetBitmap, the stream is closed after the Icon is built, both on success and on
	''' failure.
	''' </summary>
	Friend Shared Function GetIcon(ByVal DR As DataRow, ByVal idx As Integer, ByRef abyData() As Byte) As System.Drawing.Icon
		Dim result As System.Drawing.Icon = Nothing
		Dim ms As MemoryStream = GetImageStream(DR, idx)
		Try
			If ms Is Nothing Then Return Nothing
			abyData = ms.ToArray()
			If abyData.Length <= 0 Then Return Nothing
			result = New System.Drawing.Icon(ms)
		Catch ex As Exception
			result = Nothing
		Finally
			If ms Is Nothing = False Then
				ms.Close()
				ms.Dispose()
				ms = Nothing
			End If
		End Try
		Return result
	End Function

	Friend Shared Function BitmapToPngBytes(ByVal bmp As System.Drawing.Bitmap) As Byte()
		' An empty array, not Nothing, comes back when bmp is Nothing or Save throws, so callers
		' can test Length.
		Dim rval() As Byte = New Byte() {}
		If bmp Is Nothing Then Return rval
		Dim ms As New MemoryStream
		Try
			bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
			ms.Flush()
			rval = CType(ms.ToArray(), Byte())
		Catch ex As Exception
			' hier passieren manchmal so
			' komische Fehler
		Finally
			ms.Close()
			ms.Dispose()
			ms = Nothing
		End Try
		Return rval
	End Function

	Friend Shared Function IconToBytes(ByVal bmp As System.Drawing.Icon) As Byte()
		Dim rval() As Byte = New Byte() {}
		If bmp Is Nothing = False Then
			Dim ms As New MemoryStream
			Try
				bmp.Save(ms)
				ms.Flush()
				rval = CType(ms.ToArray(), Byte())
			Catch ex As Exception
				' hier passieren manchmal so
				' komische Fehler
			Finally
				ms.Close()
				ms.Dispose()
				ms = Nothing
			End Try
		End If
		Return rval
	End Function

	Public Shared Function GetBasedDatabaseName() As String
		Dim Catalog As String = ""
		' Catalog stays empty unless the string lacks the StringTable prefix (compared ignoring
		' case) and is not a web service. Only then is it parsed as a SqlClient connection string.
		If m_ConnectStr.StartsWith(StringTable.GetString(8964), StringComparison.InvariantCultureIgnoreCase) = False Then
			If ConnectStringIsWebService = False Then
				Dim myConnectionStringBuilder As New SqlConnectionStringBuilder(m_ConnectStr)
				Catalog = myConnectionStringBuilder.InitialCatalog
			End If
		End If
		Return Catalog
	End Function

    Public Shared Function CheckDB() As Boolean

        ' WaitOne without a timeout blocks until the mutex is free. This serialises concurrent
        ' first calls so only one of them can reach RunUpdate.
        If m_Mutex.WaitOne() Then

            Dim dh As New DataHandler
            Try

                Select Case DataBaseType
                    Case DataBaseTypes.SQLServer

                        If sm_DBCheck = False Then

                            If m_ConnectStr.StartsWith(StringTable.GetString(8964), StringComparison.InvariantCultureIgnoreCase) = False Then

                                If ConnectStringIsWebService = False Then

                                    ' The flag is set before RunUpdate, so an update that throws
                                    ' is logged and not retried on later calls.
                                    sm_DBCheck = True

                                    SQLUpdater.RunUpdate()

                                End If

                            End If

                        End If

                        ' The flag is also set when the update was skipped, so the SQL Server path
                        ' does its checking only on the first call.
                        sm_DBCheck = True
                End Select

            Catch ex As Exception
                LogException(ex)
            Finally
                dh.Dispose()
            End Try

            m_Mutex.ReleaseMutex()

        End If

        ' The result is False in every case; failures surface only through LogException.
        Return False

    End Function

	Public Shared Property ComputerName() As String = System.Environment.MachineName

	Public Shared Property DefaultConnectionString() As String
		Get
			Return m_ConnectStr
		End Get
		Set(ByVal value As String)
			If m_ConnectStr.Equals(value) = False Then
				m_ConnectStr = value
			End If
		End Set
	End Property
	''' <summary>
	''' The field starts as String.Empty rather than Nothing, so StartsWith and Equals on it work
	''' before any connection string is assigned.
	''' </summary>
	Private Shared m_ConnectStr As String = String.Empty

	Public Shared Property AlternateConnectionString() As String
		Get
			Return mAlternateConnectionString
		End Get
		Set(ByVal value As String)
			mAlternateConnectionString = value
		End Set
	End Property
	Private Shared mAlternateConnectionString As String = String.Empty

	Friend Shared Sub LogException(ByVal ex As Exception)
		' The output goes to the registered trace listeners, prefixed by a StringTable text and
		' followed by the full exception including the stack trace.
		System.Diagnostics.Trace.WriteLine(StringTable.GetString(8975) & ex.ToString)
	End Sub

End Class
End Namespace
