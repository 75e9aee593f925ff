' Maps rows of the TerminalUserProperty table to objects that each hold one named string value for
' a user, optionally grouped under a PropID Guid. Every shared lookup, delete and Save creates its
' own DataHandler, fills its parameter dictionary, runs the SQL and disposes it in Finally.
' Exceptions are logged through Connection.LogException and become Nothing, an empty collection or
' 0. Objects read from a row count as existing, so Save updates them by ID, while new objects are
' inserted and take the generated ID back. Value turns any object into a string plus a type name
' and back through TypeConverters, SetOrCreate ties lookup, Value and Save together, and the
' collection class adds name lookup within a PropID.
Namespace TORBELIO.Terminal.TerminalData
Public Class TerminalUserProperty
   Private _ID As Integer = 0
   Private _PropID As Guid = Guid.Empty
   ''' <summary>
   ''' Stays True until the object is read from a row or saved without error; it decides whether
   ''' Save inserts or updates.
   ''' </summary>
   Private _IsNewDatabaseObject As Boolean = True
   Private _PropertyName As String = ""
   Private _PropertyType As String = ""
   Private _PropertyValue As String = ""
   Private _UserID As Integer = 0

#Region " Object-Factory"
   Public Sub New()

   End Sub

   ''' <summary>
   ''' Expects all six columns to be present and non-null, since the casts throw on DBNull; in the
   ''' shared loaders here such an exception is caught and logged. The result is marked as existing
   ''' so that Save updates by ID.
   ''' </summary>
   Public Sub New(ByVal reader As DataRow)
      _ID = CInt(reader("ID"))
      _UserID = CInt(reader("UserID"))
      _PropID = CType(reader("PropID"), Guid)
      _PropertyName = CStr(reader("PropertyName"))
      _PropertyType = CStr(reader("PropertyType"))
      _PropertyValue = CStr(reader("PropertyValue"))
      _IsNewDatabaseObject = False
   End Sub

   ''' <summary>
   ''' Loads by primary key and returns Nothing when no row matches or the query throws.
   ''' </summary>
   Public Shared Function Create(ByVal iD As Integer) As TerminalUserProperty
      Dim result As TerminalUserProperty = Nothing
      Dim table As DataTable = Nothing
      Dim dl As DataHandler = New DataHandler
      Try
         dl.CommandText = "select * from TerminalUserProperty WHERE ID=@ID"
         dl.Prarameter.Add("@ID", iD)
         table = dl.ExecuteReader
         If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
               result = New TerminalUserProperty(table.Rows(0))
            End If
         End If
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return result
   End Function
   ''' <summary>
   ''' Does not filter on PropID, so a name stored under several PropIDs matches more than once, and
   ''' only the first returned row is used.
   ''' </summary>
   Public Shared Function ByUserAndName(ByVal UiD As Integer, ByVal Name As String) As TerminalUserProperty
      Dim result As TerminalUserProperty = Nothing
      Dim table As DataTable = Nothing
      Dim dl As DataHandler = New DataHandler
      Try
         dl.CommandText = "select * from TerminalUserProperty WHERE UserID=@UserID and PropertyName=@PropertyName"
         dl.Prarameter.Add("@UserID", UiD)
         dl.Prarameter.Add("@PropertyName", Name)
         table = dl.ExecuteReader
         If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
               result = New TerminalUserProperty(table.Rows(0))
            End If
         End If
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return result
   End Function

   ''' <summary>
   ''' SetOrCreate uses this to find the row to overwrite; a PropID of Guid.Empty finds rows that
   ''' were saved with the empty Guid.
   ''' </summary>
   Public Shared Function ByUserPropIDName(ByVal UiD As Integer, ByVal PropID As Guid, ByVal Name As String) As TerminalUserProperty
      Dim result As TerminalUserProperty = Nothing
      Dim table As DataTable = Nothing
      Dim dl As DataHandler = New DataHandler
      Try
         dl.CommandText = "select * from TerminalUserProperty WHERE UserID=@UserID and PropID=@PropID and PropertyName=@PropertyName"
         dl.Prarameter.Add("@UserID", UiD)
         dl.Prarameter.Add("@PropID", PropID)
         dl.Prarameter.Add("@PropertyName", Name)
         table = dl.ExecuteReader
         If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
               result = New TerminalUserProperty(table.Rows(0))
            End If
         End If
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return result
   End Function

   ''' <summary>
   ''' Returns the number of deleted rows, or 0 when the command throws; Finally still disposes the
   ''' handler after the Return inside Try.
   ''' </summary>
   Public Shared Function DeleteByUserID(ByVal DelUseriD As Integer) As Integer
      Dim dl As New DataHandler
      Try
         dl.CommandText = "Delete from TerminalUserProperty where UserID=@UserID"
         dl.Prarameter.Add("@UserID", DelUseriD)
         Return dl.ExecuteNonQuery()
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return 0
   End Function


   ''' <summary>
   ''' Same pattern as DeleteByUserID but for a single row, so the result is 0 or 1 when ID is the
   ''' table's key.
   ''' </summary>
   Public Shared Function Delete(ByVal iD As Integer) As Integer
      Dim dl As New DataHandler
      Try
         dl.CommandText = "Delete from TerminalUserProperty where ID=@ID"
         dl.Prarameter.Add("@ID", iD)
         Return dl.ExecuteNonQuery()
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return 0
   End Function

   ''' <summary>
   ''' Loads every row and then removes those with another PropID. It walks backwards so RemoveAt
   ''' does not shift entries still to be checked. Example: PropIDs A, B, A filtered by A: i=2 is
   ''' kept, i=1 is removed and i=0 is kept, which leaves two entries.
   ''' </summary>
   Public Shared Function GetList(ByVal PropertyID As Guid) As TerminalUserPropertyCollection
      Dim res As New TerminalUserPropertyCollection
      res = GetList()
      'dafür sorgen, dass die Liste nur Properties enthält, die auch zur Prop gehören
      For i As Integer = res.Count - 1 To 0 Step -1
         If Not res(i).PropID.Equals(PropertyID) Then
            res.RemoveAt(i)
         End If
      Next
      Return res
   End Function
   ''' <summary>
   ''' Returns an empty collection, never Nothing, when the table is empty or the query fails; the
   ''' order is whatever the database returns.
   ''' </summary>
   Public Shared Function GetList() As TerminalUserPropertyCollection
      Dim res As New TerminalUserPropertyCollection
      Dim table As DataTable = Nothing
      Dim dl As DataHandler = New DataHandler
      Try
         dl.CommandText = "select * from TerminalUserProperty"
         table = dl.ExecuteReader
         If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
               For Each row As DataRow In table.Rows
                  res.Add(New TerminalUserProperty(row))
               Next
            End If
         End If
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return res
   End Function


   ''' <summary>
   ''' Uses the same backward filtering as GetList(Guid), so the surviving entries keep the
   ''' PropertyName order of the underlying query.
   ''' </summary>
   Public Shared Function GetListByUser(ByVal SearchUserID As Integer, ByVal PropertyID As Guid) As TerminalUserPropertyCollection
      Dim res As New TerminalUserPropertyCollection
      res = GetListByUser(SearchUserID)
      For i As Integer = res.Count - 1 To 0 Step -1
         If Not res.Item(i).PropID.Equals(PropertyID) Then
            res.RemoveAt(i)
         End If
      Next
      Return res
   End Function

   Public Shared Function GetListByUser(ByVal SearchUserID As Integer) As TerminalUserPropertyCollection
      Dim res As New TerminalUserPropertyCollection

      Dim table As DataTable = Nothing
      Dim dl As DataHandler = New DataHandler
      Try
         dl.CommandText = "select * from TerminalUserProperty where userid=@userid ORDER BY PropertyName"
         dl.Prarameter.Add("@UserID", SearchUserID)
         table = dl.ExecuteReader
         If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
               For Each row As DataRow In table.Rows
                  res.Add(New TerminalUserProperty(row))
               Next
            End If
         End If
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
      Return res
   End Function


#End Region
   ''' <summary>
   ''' Stores the property under Guid.Empty, the same key that the collection's name-only indexer
   ''' searches.
   ''' </summary>
   Public Shared Function SetOrCreate(ByVal UserID As Integer, ByVal PropertyName As String, ByVal Value As Object) As Boolean
      Return SetOrCreate(UserID, Guid.Empty, PropertyName, Value)
   End Function
   Public Shared Function SetOrCreate(ByVal UserID As Integer, ByVal PropID As Guid, ByVal PropertyName As String, ByVal Value As Object) As Boolean
      ' Rejects a user ID of zero or less, an empty name and a Nothing value with False. After
      ' that it returns True whatever Save does, because Save reports nothing back.
      If UserID <= 0 OrElse String.IsNullOrEmpty(PropertyName) OrElse Value Is Nothing Then Return False
      ' Reusing a row that matches user, PropID and name makes Save update it instead of inserting
      ' a second row with the same key.
      Dim prop As TerminalUserProperty = TerminalUserProperty.ByUserPropIDName(UserID, PropID, PropertyName)
      If prop Is Nothing Then
         prop = New TerminalUserProperty
         prop.UserID = UserID
         prop.PropertyName = PropertyName
         prop.PropID = PropID
      End If
      ' If the value has no string conversion, the setter leaves PropertyValue and PropertyType as
      ' they were, and Save writes those earlier strings.
      prop.Value = Value
      prop.Save()
      Return True
   End Function
#Region " Methods "
   ''' <summary>
   ''' Both SQL batches end by selecting an ID column, so one ExecuteReader path serves insert and
   ''' update and refreshes _ID.
   ''' </summary>
   Public Overridable Sub Save()
      'if necassary Insert new Object
      Dim table As DataTable = Nothing
      Dim dl As DataHandler = New DataHandler
      Try
         If IsNewDatabaseObject Then
            ' scope_Identity returns the identity value created in this scope, which is the new
            ' row's ID.
            dl.CommandText = "Insert Into TerminalUserProperty (PropID,UserID,PropertyName,PropertyType,PropertyValue)" & _
                             "Values  (@PropID,@UserID,@PropertyName, @PropertyType,@PropertyValue) SELECT scope_Identity() AS ID"
         Else
            ' @ID is added only for the update branch, because the insert lets the database
            ' generate the key.
            dl.Prarameter.Add("@ID", ID)
            dl.CommandText = "UPDATE TerminalUserProperty  SET PropID=@PropID, UserID=@UserID, PropertyName=@PropertyName, PropertyType=@PropertyType,PropertyValue=@PropertyValue WHERE ID=@ID SELECT @ID AS ID"
         End If
         dl.Prarameter.Add("@PropID", _PropID)
         dl.Prarameter.Add("@UserID", _UserID)
         dl.Prarameter.Add("@PropertyName", _PropertyName)
         dl.Prarameter.Add("@PropertyType", _PropertyType)
         dl.Prarameter.Add("@PropertyValue", _PropertyValue)
         table = dl.ExecuteReader
         If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
               ' Convert.ToInt32 accepts the decimal that SQL Server's scope_Identity returns as
               ' well as the integer echoed back by the update.
               _ID = Convert.ToInt32(table.Rows(0)("ID"))
            End If
         End If
         ' Reached only when the command did not throw, so a failed insert leaves the object new
         ' and the next Save tries the insert again.
         IsNewDatabaseObject = False
      Catch ex As Exception
         Connection.LogException(ex)
      Finally
         dl.Dispose()
         dl = Nothing
      End Try
   End Sub

#End Region

#Region "Properties "
   Public Overridable Property ID() As Integer
      Get
         Return _ID
      End Get
      Set(ByVal value As Integer)
         _ID = value
      End Set
   End Property

   Public Overridable Property PropID() As Guid
      Get
         Return _PropID
      End Get
      Set(ByVal value As Guid)
         _PropID = value
      End Set
   End Property
   Public Overridable Property UserID() As Integer
      Get
         Return _UserID
      End Get
      Set(ByVal value As Integer)
         _UserID = value
      End Set
   End Property
#End Region

   Public Overridable Property IsNewDatabaseObject() As Boolean
      Get
         Return _IsNewDatabaseObject
      End Get
      Set(ByVal Value As Boolean)
         _IsNewDatabaseObject = Value
      End Set
   End Property
   Public Overridable Property PropertyName() As String
      Get
         Return _PropertyName
      End Get
      Set(ByVal Value As String)
         ' Nothing or an empty string is ignored and keeps the previous name; longer names are cut
         ' to their first 150 characters, so 200 characters store 150.
         If Not String.IsNullOrEmpty(Value) Then
            If Value.Length > 150 Then
               _PropertyName = Value.Substring(0, 150)
            Else
               _PropertyName = Value
            End If
         End If
      End Set
   End Property
   Public Overridable Property PropertyType() As String
      Get
         Return _PropertyType
      End Get
      Set(ByVal Value As String)
         _PropertyType = Value
      End Set
   End Property
   Public Overridable Property PropertyValue() As String
      Get
         Return _PropertyValue
      End Get
      Set(ByVal Value As String)
         _PropertyValue = Value
      End Set
   End Property

   ''' <summary>
   ''' Falls back to the raw string when the type name is empty, cannot be resolved or has no
   ''' converter from String; a failed conversion is logged and also yields the raw string. Example:
   ''' an Int32 type name with value "42" returns the integer 42.
   ''' </summary>
   Public Overridable Property Value() As Object
      Get
         Dim result As Object = _PropertyValue
         Try
            If Not String.IsNullOrEmpty(_PropertyValue) Then
               If Not String.IsNullOrEmpty(_PropertyType) Then
                  Dim t As Type
                  ' False makes an unknown name yield Nothing instead of throwing. A name without
                  ' an assembly (as older rows hold) is searched only in the calling assembly and
                  ' mscorlib.
                  t = System.Type.GetType(_PropertyType, False)
                  If Not t Is Nothing Then
                     ' The converter comes from the resolved type because only the type name is
                     ' stored; the setter produced that name, so this is the reverse of its
                     ' conversion.
                     Dim tc As ComponentModel.TypeConverter = ComponentModel.TypeDescriptor.GetConverter(t)
                     If tc.CanConvertFrom(GetType(String)) Then
                        Return tc.ConvertFrom(_PropertyValue)
                     End If
                  End If
               End If
            End If
         Catch ex As Exception
            Connection.LogException(ex)
         End Try
         Return result
      End Get
      Set(ByVal Value As Object)
         If Not Value Is Nothing Then
            ' Nothing, or a value with no string conversion, leaves both fields unchanged. The
            ' type name comes from the runtime type, not the declared one, and names its assembly.
            Dim tc As ComponentModel.TypeConverter = ComponentModel.TypeDescriptor.GetConverter(Value)
            If tc.CanConvertTo(GetType(String)) Then
               ' The string comes from the value's own converter; the getter later parses it with
               ' the converter of the stored type name.
               _PropertyValue = CStr(tc.ConvertTo(Value, GetType(String)))
               _PropertyType = Value.GetType.AssemblyQualifiedName
            End If
         End If
      End Set
   End Property

End Class

''' <summary>
''' Typed list over CollectionBase whose loaders fill it from database rows. The integer indexer
''' throws for a bad index, and the name indexers return Nothing when nothing matches.
''' </summary>
Public Class TerminalUserPropertyCollection
   Inherits System.Collections.CollectionBase

   ''' <summary>
   ''' Returns the position where the item was added.
   ''' </summary>
   Public Overridable Function Add(ByVal value As TerminalUserProperty) As Integer
      Return MyBase.List.Add(value)
   End Function
   Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As TerminalUserProperty
      Get
         Return CType(MyBase.List.Item(index), TerminalUserProperty)
      End Get
   End Property
   ''' <summary>
   ''' Finds only entries whose PropID is Guid.Empty, so properties saved under another PropID need
   ''' the two-argument indexer.
   ''' </summary>
   Default Public ReadOnly Property Item(ByVal PropertyName As String) As TerminalUserProperty
      Get
         Return Item(Guid.Empty, PropertyName)
      End Get
   End Property
   ''' <summary>
   ''' Linear scan that returns the first entry with an equal PropID and a name that matches
   ''' ignoring case under the invariant culture. An empty or Nothing name returns Nothing at once.
   ''' </summary>
   Default Public ReadOnly Property Item(ByVal PropID As Guid, ByVal PropertyName As String) As TerminalUserProperty
      Get
         If Not String.IsNullOrEmpty(PropertyName) Then
            For Each p As TerminalUserProperty In MyBase.InnerList
               If p.PropID.Equals(PropID) Then
                  If p.PropertyName.Equals(PropertyName, StringComparison.InvariantCultureIgnoreCase) Then
                     Return p
                  End If
               End If
            Next
         End If
         Return Nothing
      End Get
   End Property

End Class
End Namespace
