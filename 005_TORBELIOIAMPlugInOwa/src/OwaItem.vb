' Maps one row of a stored-procedure result onto an object with an account name, password, URL, a
' flags value and three generic integer and three generic string slots, and writes it back the
' same way. Loading goes through the shared Create, CreateByAccessID or GetList methods. Each one
' sets up the passed IDataBaseAccess, runs a procedure and hands each DataRow to the DataRow
' constructor. Save chooses insert or update from the IsNewDatabaseObject flag, which the default
' constructor sets and the DataRow constructor clears. Every database method first clears the
' parameter list of the DB object, so parameters from an earlier call on the same object are not
' sent again.
Imports TORBELIO.IAM.ServicePlugin.Interfaces

''' <summary>
''' Repräsentiert einen Owa Item aus der Owa Datenbank
''' </summary>
Public Class OwaItem

    ''' <summary>
    ''' The only member is None = 0, so no bit has a name. Loading casts any stored integer into the
    ''' enum without a range check, and Save writes it back as the same integer, so unnamed bits
    ''' survive a load-and-save round trip.
    ''' </summary>
    <System.Flags()> _
    Public Enum OwaFlags
        None = &H0
    End Enum

    ''' <summary>
    ''' Starts True, so a fresh object inserts on Save. The DataRow constructor and a successful
    ''' Save set it False, which makes later Saves update.
    ''' </summary>
    Private _isNewObject As Boolean = True
    Private _iD_OwaDaten As Integer = 0
    Private _accessID As Integer = 0
    ''' <summary>
    ''' These three have no initializer here; both constructors assign them, and the default one
    ''' uses empty strings.
    ''' </summary>
    Private _userName As String
    Private _password As String
    Private _owaUrl As String
    Private _owaFlags As OwaItem.OwaFlags = OwaItem.OwaFlags.None
    Private _owaDataInt1 As Integer = 0
    Private _owaDataInt2 As Integer = 0
    Private _owaDataInt3 As Integer = 0
    Private _owaDataStr1 As String = ""
    Private _owaDataStr2 As String = ""
    Private _owaDataStr3 As String = ""

    ''' <summary>
    ''' Erstellen eines neuem Owa Items
    ''' </summary>
    Public Sub New()
        ' Every field gets its empty value, so a Save right after construction sends empty strings
        ' and zeros rather than Nothing, and it inserts because the flag is True.
        _isNewObject = True
        _iD_OwaDaten = 0
        _accessID = 0
        _userName = ""
        _password = ""
        _owaUrl = ""
        _owaFlags = OwaItem.OwaFlags.None
        _owaDataInt1 = 0
        _owaDataInt2 = 0
        _owaDataInt3 = 0
        _owaDataStr1 = ""
        _owaDataStr2 = ""
        _owaDataStr3 = ""
    End Sub

    ''' <summary>
    ''' Erstellen aus einer DataRow
    ''' </summary>
    Public Sub New(ByVal reader As DataRow)
        ' Each named column must exist in the row or indexing throws, and a DBNull in any column
        ' makes its cast fail.
        _iD_OwaDaten = CType(reader("ID_OwaDaten"), Integer)
        _accessID = CType(reader("AccessID"), Integer)
        _userName = CType(reader("Username"), String)
        _password = CType(reader("Password"), String)
        _owaUrl = CType(reader("OwaUrl"), String)
        ' The stored value is converted to Integer first and then cast to the enum; for example, a
        ' stored 0 gives OwaFlags.None.
        _owaFlags = CType(CInt(reader("OwaFlags")), OwaItem.OwaFlags)
        _owaDataInt1 = CType(reader("OwaDataInt1"), Integer)
        _owaDataInt2 = CType(reader("OwaDataInt2"), Integer)
        _owaDataInt3 = CType(reader("OwaDataInt3"), Integer)
        _owaDataStr1 = CType(reader("OwaDataStr1"), String)
        _owaDataStr2 = CType(reader("OwaDataStr2"), String)
        _owaDataStr3 = CType(reader("OwaDataStr3"), String)
        ' Marks the object as already stored, so Save runs the update procedure with this row's
        ' ID.
        _isNewObject = False
    End Sub

    ''' <summary>
    ''' Lade einen OwaItem aus der Datenbank
    ''' </summary>
    Public Shared Function Create(ByVal DB As IDataBaseAccess, ByVal iD As Integer) As OwaItem
        Dim returnItem As OwaItem = Nothing
        Dim table As DataTable = Nothing
        Try
            ' Every method here follows the same order: clear, command type, command text,
            ' parameters, execute.
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "uspOWA_OwaDaten_LoadOne"

            DB.Prarameter.Add("@Id_OwaDaten", iD)

            table = DB.ExecuteReader()
            If Not table Is Nothing Then
                ' Only the first row is used. Zero rows leave returnItem as Nothing, so callers
                ' get Nothing for a missing ID.
                If table.Rows.Count >= 1 Then
                    returnItem = New OwaItem(table.Rows(0))
                End If
            End If
        Catch ex As Exception
            ' The exception is logged and swallowed. Nothing after the assignment can throw, so a
            ' failed load also returns Nothing.
            PlugInInformation.ConsoleOutput("OwaItem.Create : " & ex.ToString)
        End Try
        Return returnItem
    End Function

    ''' <summary>
    ''' Lade einen OwaItem anhand der AccessID aus der Datenbank
    ''' </summary>
    Public Shared Function CreateByAccessID(ByVal DB As IDataBaseAccess, ByVal AccessID As Integer) As OwaItem
        Dim returnItem As OwaItem = Nothing
        Dim table As DataTable = Nothing
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "uspOWA_OwaDaten_LoadOneByAccessID"

            DB.Prarameter.Add("@AccessID", AccessID)

            table = DB.ExecuteReader()
            If Not table Is Nothing Then
                ' If several rows carry the same AccessID, the first row the procedure returns is
                ' used.
                If table.Rows.Count > 0 Then
                    returnItem = New OwaItem(table.Rows(0))
                End If
            End If
        Catch ex As Exception
            PlugInInformation.ConsoleOutput("OwaItem.Create : " & ex.ToString)
        End Try
        Return returnItem
    End Function
    ''' <summary>
    ''' Löscht einen OwaItem aus der Datenbank
    ''' </summary>
    Public Shared Function Delete(ByVal DB As IDataBaseAccess, ByVal iD As Integer) As Integer
        Dim ret As Integer = 0
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "uspOWA_OwaDaten_DeleteOne"
            DB.Prarameter.Add("@Id_OwaDaten", iD)
            ' The result of ExecuteNonQuery is passed through unchanged.
            ret = DB.ExecuteNonQuery()
        Catch ex As Exception
            PlugInInformation.ConsoleOutput("OwaItem.Create : " & ex.ToString)
            ' A failure also yields 0, so callers cannot tell an error from a result of 0.
            Return 0
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Löscht einen OwaItem anhand der AccessID aus der Datenbank
    ''' </summary>
    Public Shared Function DeleteByAccessID(ByVal DB As IDataBaseAccess, ByVal AccessiD As Integer) As Integer
        Dim ret As Integer = 0
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "uspOWA_OwaDaten_DeleteOneByAccessId"
            DB.Prarameter.Add("@AccessID", AccessiD)
            ' Works like Delete but keys on the AccessID; errors are logged and return 0.
            ret = DB.ExecuteNonQuery()
        Catch ex As Exception
            PlugInInformation.ConsoleOutput("OwaItem.Create : " & ex.ToString)
            Return 0
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Lade alle OwaItems aus der Datenbank
    ''' </summary>
    Public Shared Function GetList(ByVal DB As IDataBaseAccess) As OwaItemCollection
        ' The collection is created before the Try, so the method never returns Nothing; no rows
        ' or an error give an empty collection.
        Dim OwaItemCollection As New OwaItemCollection
        Dim table As DataTable = Nothing
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            DB.CommandText = "uspOWA_OwaDaten_LoadAll"
            table = DB.ExecuteReader()
            If Not table Is Nothing Then
                If table.Rows.Count > 0 Then
                    For Each Row As DataRow In table.Rows
                        ' If mapping one row throws, the loop stops, and the items added so far
                        ' are still returned.
                        OwaItemCollection.Add(New OwaItem(Row))
                    Next
                End If
            End If
        Catch ex As Exception
            PlugInInformation.ConsoleOutput("OwaItem.Create : " & ex.ToString)
        End Try
        Return OwaItemCollection
    End Function

    ''' <summary>
    ''' Speichern eines OwaItems
    ''' </summary>
    Public Overridable Sub Save(ByVal DB As IDataBaseAccess)
        Dim table As DataTable = Nothing
        Try
            DB.Prarameter.Clear()
            DB.CommandType = CommandType.StoredProcedure
            ' Insert sends no ID, while update sends @Id_OwaDaten ahead of the shared parameters.
            ' Setting ID on a new object therefore has no effect on the insert.
            If Me.IsNewDatabaseObject Then
                DB.CommandText = "uspOWA_OwaDaten_InsertOne"
            Else
                DB.Prarameter.Add("@Id_OwaDaten", Me.ID)
                DB.CommandText = "uspOWA_OwaDaten_UpdateOne"
            End If

            DB.Prarameter.Add("@AccessID", Me.AccessID)
            DB.Prarameter.Add("@Username", Me.UserName)
            DB.Prarameter.Add("@Password", Me.Password)
            DB.Prarameter.Add("@OwaUrl", Me.OwaUrl)
            DB.Prarameter.Add("@OwaFlags", CType(Me.OwaFlag, Integer))
            DB.Prarameter.Add("@OwaDataInt1", Me.OwaDataInt1)
            DB.Prarameter.Add("@OwaDataInt2", Me.OwaDataInt2)
            DB.Prarameter.Add("@OwaDataInt3", Me.OwaDataInt3)
            DB.Prarameter.Add("@OwaDataStr1", Me.OwaDataStr1)
            DB.Prarameter.Add("@OwaDataStr2", Me.OwaDataStr2)
            DB.Prarameter.Add("@OwaDataStr3", Me.OwaDataStr3)

            ' ExecuteReader is used instead of ExecuteNonQuery so the procedure can return a row
            ' carrying ID_OwaDaten.
            table = DB.ExecuteReader()
            If Not table Is Nothing Then
                If table.Rows.Count > 0 Then
                    ' On insert, this takes the ID_OwaDaten value the procedure returns; for
                    ' example, a new object's 0 becomes that value. If no row comes back, the ID
                    ' stays as it was.
                    Me._iD_OwaDaten = Convert.ToInt32(table.Rows(0)("ID_OwaDaten"))
                End If
            End If
            ' Reached only without an exception. A failed insert leaves the flag True, so the next
            ' Save inserts again. Errors are logged, then thrown.
            Me.IsNewDatabaseObject = False
        Catch ex As Exception
            PlugInInformation.ConsoleOutput("OwaItem.Create : " & ex.ToString)
            ' Unlike the load and delete methods, Save rethrows after logging, so callers must
            ' handle its failures.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Interne ID, Primary Key in der Datenbank
    ''' </summary>
    Public Overridable Property ID() As Integer
        Get
            Return Me._iD_OwaDaten
        End Get
        Set(ByVal Value As Integer)
            ' Changing ID on a loaded object sends the next update to the row with that ID.
            Me._iD_OwaDaten = Value
        End Set
    End Property
    ''' <summary>
    ''' Beim laden aus der Datenbank wird dies auf False gesetzt. Bei einem Save() wird aufgrund dieses Flags
    ''' entschieden, ob ein Insert oder ein Update gemacht wird.
    ''' </summary>
    Public Overridable Property IsNewDatabaseObject() As Boolean
        Get
            Return Me._isNewObject
        End Get
        Set(ByVal Value As Boolean)
            ' Setting this True on a loaded object makes the next Save insert a new row with the
            ' same values instead of updating.
            Me._isNewObject = Value
        End Set
    End Property

    ''' <summary>
    ''' AccesID
    ''' </summary>
    Public Property AccessID() As Integer
        Get
            Return Me._accessID
        End Get
        Set(ByVal Value As Integer)
            Me._accessID = Value
        End Set
    End Property

    ''' <summary>
    ''' Liefert oder setzt den Username
    ''' </summary>
    Public Property UserName() As String
        Get
            Return Me._userName
        End Get
        Set(ByVal Value As String)
            Me._userName = Value
        End Set
    End Property

    ''' <summary>
    ''' Liefert oder setzt das Owa Account Passwort
    ''' </summary>
    Public Property Password() As String
        Get
            Return Me._password
        End Get
        Set(ByVal Value As String)
            Me._password = Value
        End Set
    End Property

    ''' <summary>
    ''' Flags aus allen Werten OwaFlags (as enum) kombinieren
    ''' </summary>
    Public Property OwaFlag() As Owaitem.OwaFlags
        Get
            Return Me._owaFlags
        End Get
        Set(ByVal Value As Owaitem.OwaFlags)
            Me._owaFlags = value
        End Set
    End Property

    ''' <summary>
    ''' Wert in Abhängigkeit OwaFlags = ...
    ''' </summary>
    Public Property OwaDataInt1() As Integer
        Get
            ' The six generic slots are passed to and from the procedures as they are; nothing
            ' here gives them a meaning.
            Return Me._owaDataInt1
        End Get
        Set(ByVal Value As Integer)
            Me._owaDataInt1 = Value
        End Set
    End Property


    ''' <summary>
    ''' Wert in Abhängigkeit OwaFlags = ...
    ''' </summary>
    Public Property OwaDataInt2() As Integer
        Get
            Return Me._owaDataInt2
        End Get
        Set(ByVal Value As Integer)
            Me._owaDataInt2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Wert in Abhängigkeit OwaFlags = ...
    ''' </summary>
    Public Property OwaDataInt3() As Integer
        Get
            Return Me._owaDataInt3
        End Get
        Set(ByVal Value As Integer)
            Me._owaDataInt3 = Value
        End Set
    End Property


    ''' <summary>
    ''' Wert in Abhängigkeit OwaFlags = ...
    ''' </summary>
    Public Property OwaDataStr1() As String
        Get
            Return Me._owaDataStr1
        End Get
        Set(ByVal Value As String)
            Me._owaDataStr1 = Value
        End Set
    End Property

    ''' <summary>
    ''' Wert in Abhängigkeit OwaFlags = ...
    ''' </summary>
    Public Property OwaDataStr2() As String
        Get
            Return Me._owaDataStr2
        End Get
        Set(ByVal Value As String)
            Me._owaDataStr2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Wert in Abhängigkeit OwaFlags = ...
    ''' </summary>
    Public Property OwaDataStr3() As String
        Get
            Return Me._owaDataStr3
        End Get
        Set(ByVal Value As String)
            Me._owaDataStr3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Owa Url des Postfachs
    ''' </summary>
    Public Property OwaUrl() As String
        Get
            Return Me._owaUrl
        End Get
        Set(ByVal Value As String)
            ' Stored as given; no format check is made before Save sends it as @OwaUrl.
            Me._owaUrl = Value
        End Set
    End Property

End Class
