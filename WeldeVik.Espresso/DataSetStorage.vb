Option Explicit On 

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Text
Imports WeldeVik.Espresso.ISICrypto

Module DataSetStorage

#Region "  Schema  "

    Public Function CreateFieldTable(ByRef ds As DataSet) As DataTable
        '----------------------------------------------------------------------------
        '   Function to create the Fields table
        '----------------------------------------------------------------------------

        '=====================================
        '   table declarations
        '=====================================
        Dim cln As DataColumn
        Dim tbl As New DataTable("Fields")

        '============================================
        '   Add the ID column
        '============================================
        'Column definitions
        cln = New DataColumn("ID", GetType(System.Int32))
        cln.Unique = True
        cln.AllowDBNull = False
        cln.AutoIncrement = True
        cln.AutoIncrementSeed = 1
        cln.AutoIncrementStep = 1
        tbl.Columns.Add(cln)
        '=========================================
        '   create the primary key
        '=========================================
        tbl.PrimaryKey = New DataColumn() {cln}
        '============================================
        '   Add the Name column
        '============================================
        'Column definitions
        cln = New DataColumn("Name", GetType(System.String))
        cln.AllowDBNull = False
        cln.MaxLength = 50
        cln.Unique = True
        tbl.Columns.Add(cln)
        '============================================
        '   Add the IsPrincipal column
        '============================================
        'Column definitions
        cln = New DataColumn("IsPrincipal", GetType(System.Boolean))
        cln.AllowDBNull = False
        cln.DefaultValue = False
        tbl.Columns.Add(cln)
        '============================================
        '   Add the DataType column
        '============================================
        'Column definitions
        cln = New DataColumn("DataType", GetType(System.String))
        cln.AllowDBNull = False
        cln.DefaultValue = Routines.FieldDescriptor.FieldDataTypes.Text.ToString()
        tbl.Columns.Add(cln)
        '============================================
        '   Add the IsVisible column
        '============================================
        'Column definitions
        cln = New DataColumn("IsVisible", GetType(System.Boolean))
        cln.AllowDBNull = False
        cln.DefaultValue = True
        tbl.Columns.Add(cln)
        '============================================
        '   Add the Order column
        '============================================
        'Column definitions
        cln = New DataColumn("Order", GetType(System.Int32))
        cln.AllowDBNull = False
        cln.Unique = True
        tbl.Columns.Add(cln)
        '============================================
        '   Add the IsFilter column
        '============================================
        'Column definitions
        cln = New DataColumn("IsFilter", GetType(System.Boolean))
        cln.AllowDBNull = False
        cln.DefaultValue = False
        tbl.Columns.Add(cln)
        '=========================================
        '   add the table to the dataset
        '=========================================
        ds.Tables.Add(tbl)

        '=========================================
        '   return value
        '=========================================
        Return tbl

    End Function

    Public Function CreateDocumentsTable(ByRef ds As DataSet) As DataTable
        '----------------------------------------------------------------------------
        '   Function to create the Documents table
        '----------------------------------------------------------------------------

        '=====================================
        '   table declarations
        '=====================================
        Dim cln As DataColumn
        Dim tbl As New DataTable("Documents")

        '============================================
        '   Add the ID column
        '============================================
        'Column definitions
        cln = New DataColumn("ID", GetType(System.Int32))
        cln.Unique = True
        cln.AllowDBNull = False
        cln.AutoIncrement = True
        cln.AutoIncrementSeed = 1
        cln.AutoIncrementStep = 1
        tbl.Columns.Add(cln)
        '=========================================
        '   create the primary key
        '=========================================
        tbl.PrimaryKey = New DataColumn() {cln}
        '=========================================
        '   add the table to the dataset
        '=========================================
        ds.Tables.Add(tbl)

        '=========================================
        '   return value
        '=========================================
        Return tbl

    End Function

    Public Function CreatePinSourceTable(ByRef ds As DataSet) As DataTable
        '----------------------------------------------------------------------------
        '   Function to create the PinSource table
        '----------------------------------------------------------------------------

        '=====================================
        '   table declarations
        '=====================================
        Dim cln As DataColumn
        Dim tbl As New DataTable("PinSource")

        '============================================
        '   Add the ID column
        '============================================
        'Column definitions
        cln = New DataColumn("ID", GetType(System.Int32))
        cln.Unique = True
        cln.AllowDBNull = False
        cln.AutoIncrement = True
        cln.AutoIncrementSeed = 1
        cln.AutoIncrementStep = 1
        tbl.Columns.Add(cln)
        '=========================================
        '   create the primary key
        '=========================================
        tbl.PrimaryKey = New DataColumn() {cln}
        '============================================
        '   Add the PinSource column
        '============================================
        'Column definitions
        cln = New DataColumn("PinSource", GetType(System.String))
        cln.AllowDBNull = True
        tbl.Columns.Add(cln)
        '============================================
        '   Add the UseMask column
        '============================================
        'Column definitions
        cln = New DataColumn("UseMask", GetType(System.Boolean))
        cln.DefaultValue = False
        cln.AllowDBNull = False
        tbl.Columns.Add(cln)
        '============================================
        '   Add the RetentionDate column
        '============================================
        'Column definitions
        cln = New DataColumn("RetentionDate", GetType(System.DateTime))
        cln.AllowDBNull = True
        cln.DefaultValue = DBNull.Value
        tbl.Columns.Add(cln)
        '=========================================
        '   add the table to the dataset
        '=========================================
        ds.Tables.Add(tbl)

        '=========================================
        '   return value
        '=========================================
        Return tbl

    End Function

    Public Function CreateSettingsTable(ByRef ds As DataSet) As DataTable
        '----------------------------------------------------------------------------
        '   Function to create the Settings table
        '----------------------------------------------------------------------------

        '=====================================
        '   table declarations
        '=====================================
        Dim cln As DataColumn
        Dim tbl As New DataTable("Settings")

        '============================================
        '   Add the ID column
        '============================================
        'Column definitions
        cln = New DataColumn("ID", GetType(System.Int32))
        cln.Unique = True
        cln.AllowDBNull = False
        tbl.Columns.Add(cln)
        '=========================================
        '   create the primary key
        '=========================================
        tbl.PrimaryKey = New DataColumn() {cln}
        '============================================
        '   Add the Value column
        '============================================
        'Column definitions
        cln = New DataColumn("Value", GetType(System.String))
        cln.AllowDBNull = True
        cln.DefaultValue = DBNull.Value
        tbl.Columns.Add(cln)
        '=========================================
        '   add the table to the dataset
        '=========================================
        ds.Tables.Add(tbl)

        '=========================================
        '   return value
        '=========================================
        Return tbl

    End Function

    Public Function CreateUsersTable(ByRef ds As DataSet) As DataTable
        '----------------------------------------------------------------------------
        '   Function to create the Users table
        '----------------------------------------------------------------------------

        '=====================================
        '   table declarations
        '=====================================
        Dim cln As DataColumn
        Dim tbl As New DataTable("Users")

        '============================================
        '   Add the ID column
        '============================================
        'Column definitions
        cln = New DataColumn("ID", GetType(System.Int32))
        cln.Unique = True
        cln.AutoIncrement = True
        cln.AutoIncrementSeed = 0
        cln.AutoIncrementStep = 1
        cln.AllowDBNull = False
        tbl.Columns.Add(cln)
        '=========================================
        '   create the primary key
        '=========================================
        tbl.PrimaryKey = New DataColumn() {cln}
        '============================================
        '   Add the UserNames column
        '============================================
        'Column definitions
        cln = New DataColumn("UserNames", GetType(System.String))
        cln.AllowDBNull = True
        cln.DefaultValue = DBNull.Value
        tbl.Columns.Add(cln)
        '============================================
        '   Add the Password column
        '============================================
        'Column definitions
        cln = New DataColumn("Password", GetType(System.Int32))
        cln.AllowDBNull = True
        cln.DefaultValue = DBNull.Value
        tbl.Columns.Add(cln)
        '============================================
        '   Add the RoleID column
        '============================================
        'Column definitions
        cln = New DataColumn("RoleID", GetType(System.Int32))
        cln.AllowDBNull = True
        cln.DefaultValue = 2
        tbl.Columns.Add(cln)
        '=========================================
        '   add the table to the dataset
        '=========================================
        ds.Tables.Add(tbl)

        '=========================================
        '   return value
        '=========================================
        Return tbl

    End Function

    Public Function CreateFieldLinksTable(ByRef ds As DataSet) As DataTable
        '----------------------------------------------------------------------------
        '   Function to create the FieldLinks table and its relations
        '----------------------------------------------------------------------------

        '=====================================
        '   table declarations
        '=====================================
        Dim cln As DataColumn
        Dim clnSource As DataColumn
        Dim clnTarget As DataColumn
        Dim tbl As New DataTable("FieldLinks")
        Dim rel As DataRelation

        '============================================
        '   Add the ID column
        '============================================
        'Column definitions
        cln = New DataColumn("ID", GetType(System.Int32))
        cln.Unique = True
        cln.AllowDBNull = False
        cln.AutoIncrement = True
        cln.AutoIncrementSeed = 0
        cln.AutoIncrementStep = 1
        tbl.Columns.Add(cln)
        '=========================================
        '   create the primary key
        '=========================================
        tbl.PrimaryKey = New DataColumn() {cln}
        '============================================
        '   Add the SourceFieldID column
        '============================================
        'Column definitions
        clnSource = New DataColumn("SourceFieldID", GetType(System.Int32))
        clnSource.AllowDBNull = False
        tbl.Columns.Add(clnSource)
        '============================================
        '   Add the TargetFieldID column
        '============================================
        'Column definitions
        clnTarget = New DataColumn("TargetFieldID", GetType(System.Int32))
        clnTarget.AllowDBNull = False
        tbl.Columns.Add(clnTarget)
        '=========================================
        '   add the table to the dataset
        '=========================================
        ds.Tables.Add(tbl)

        '=========================================
        '   relations to the Fields table
        '=========================================
        rel = New DataRelation("SourceField", ds.Tables("Fields").Columns("ID"), clnSource)
        ds.Relations.Add(rel)
        rel = New DataRelation("TargetField", ds.Tables("Fields").Columns("ID"), clnTarget)
        ds.Relations.Add(rel)

        '=========================================
        '   return value
        '=========================================
        Return tbl

    End Function

#End Region

#Region "  Files  "

    Public Function LoadEncryptedDataSet(ByVal fileName As String, ByVal password As String) As DataSet
        '----------------------------------------------------------------------------
        '   Function to load a serialized and encrypted dataset
        '----------------------------------------------------------------------------
        Dim result As DataSet = Nothing
        Dim inputStream As FileStream = Nothing
        Dim buffer As MemoryStream = Nothing

        Try
            Dim data As DataSet
            Dim key As String
            Dim iv As String
            Dim serializer As XmlSerializer

            key = "YOUR-DEFAULT-KEY"
            iv = "YOUR-DEFAULT-IV"
            GetEncryptionKeys(password, key, iv)
            inputStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
            buffer = New MemoryStream()
            CryptFile(inputStream, buffer, DeriveKeyBytes(key, 8, New UTF8Encoding), DeriveKeyBytes(iv, 8, New UTF8Encoding), CryptoMode.Decrypt)
            inputStream.Close()
            inputStream = Nothing
            data = New DataSet("StorageData")
            serializer = New XmlSerializer(GetType(DataSet), "[221]")
            buffer.Position = 0
            Try
                data = CType(serializer.Deserialize(buffer), DataSet)
            Catch formatEx As InvalidOperationException
                '=========================================
                '   retry with the default keys
                '=========================================
                buffer.Close()
                buffer = Nothing
                key = "YOUR-DEFAULT-KEY"
                iv = "YOUR-DEFAULT-IV"
                GetEncryptionKeys(Nothing, key, iv)
                inputStream = New FileStream(fileName, FileMode.Open, FileAccess.Read)
                buffer = New MemoryStream()
                CryptFile(inputStream, buffer, DeriveKeyBytes(key, 8, New UTF8Encoding), DeriveKeyBytes(iv, 8, New UTF8Encoding), CryptoMode.Decrypt)
                inputStream.Close()
                inputStream = Nothing
                data = New DataSet("StorageData")
                serializer = New XmlSerializer(GetType(DataSet), "[221]")
                buffer.Position = 0
                Try
                    data = CType(serializer.Deserialize(buffer), DataSet)
                Catch retryEx As InvalidOperationException
                    MessageBox.Show(retryEx.Message)
                    data = Nothing
                End Try
            End Try
            buffer.Close()
            buffer = Nothing
            result = data
        Catch ex As Exception
            MessageBox.Show("" & New StackFrame().GetMethod().Name & ": " & ex.Source & ": " & ex.Message)
        Finally
            If buffer IsNot Nothing Then
                buffer.Close()
                buffer = Nothing
            End If
            If inputStream IsNot Nothing Then
                inputStream.Close()
                inputStream = Nothing
            End If
        End Try
        Return result

    End Function

    Public Sub SaveDataSetXml(ByRef ds As DataSet, ByVal fileName As String)
        '----------------------------------------------------------------------------
        '   Sub to save a dataset with its schema
        '----------------------------------------------------------------------------
        Dim writer As XmlTextWriter = Nothing

        Try
            writer = New XmlTextWriter(fileName, Encoding.UTF8)
            ds.WriteXml(writer, XmlWriteMode.WriteSchema)
        Catch ex As Exception
            Trace.WriteLine("Error saving " & fileName & ": " & ex.Message, "Error")
            Throw
        Finally
            If writer IsNot Nothing Then
                writer.Flush()
                writer.Close()
            End If
        End Try

    End Sub

    Public Function LoadDataSetXml(ByVal fileName As String, ByVal dataSetName As String) As DataSet
        '----------------------------------------------------------------------------
        '   Function to load a dataset with its schema
        '----------------------------------------------------------------------------
        Dim inputStream As FileStream = Nothing
        Dim result As DataSet

        Try
            Dim data As DataSet

            inputStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
            data = New DataSet(dataSetName)
            data.ReadXml(inputStream, XmlReadMode.ReadSchema)
            result = data
        Catch ioEx As IOException
            Trace.WriteLine("Error loading " & fileName & ": " & ioEx.Message, "Error")
            result = Nothing
        Catch ex As Exception
            Trace.WriteLine("Error loading " & fileName & ": " & ex.Message, "Error")
            result = Nothing
        Finally
            If inputStream IsNot Nothing Then
                inputStream.Close()
            End If
        End Try
        Return result

    End Function

    Public Sub SaveEncryptedDataSetXml(ByRef ds As DataSet, ByVal fileName As String, ByVal password As String, ByVal key As String, ByVal iv As String)
        '----------------------------------------------------------------------------
        '   Sub to save an encrypted dataset with its schema
        '----------------------------------------------------------------------------
        Dim cryptStream As CryptoStream = Nothing

        Try
            Dim writer As XmlTextWriter
            Dim transform As ICryptoTransform
            Dim des As DESCryptoServiceProvider
            Dim ivBytes As Byte()
            Dim keyBytes As Byte()

            GetEncryptionKeys(password, key, iv)
            writer = New XmlTextWriter(fileName, Encoding.UTF8)
            keyBytes = DeriveKeyBytes(key, 8, New UTF8Encoding)
            ivBytes = DeriveKeyBytes(iv, 8, New UTF8Encoding)
            des = New DESCryptoServiceProvider()
            transform = des.CreateEncryptor(keyBytes, ivBytes)
            cryptStream = New CryptoStream(writer.BaseStream, transform, CryptoStreamMode.Write)
            ds.WriteXml(cryptStream, XmlWriteMode.WriteSchema)
        Catch ex As Exception
            Trace.WriteLine("Error saving encrypted file " & fileName & ": " & ex.Message, "Error")
            Throw
        Finally
            If cryptStream IsNot Nothing Then
                cryptStream.FlushFinalBlock()
                cryptStream.Close()
            End If
        End Try

    End Sub

    Public Function LoadEncryptedDataSetWithKeys(ByVal fileName As String, ByVal password As String, ByVal key As String, ByVal iv As String, ByVal dataSetName As String) As DataSet
        '----------------------------------------------------------------------------
        '   Function to load an encrypted dataset with its schema
        '----------------------------------------------------------------------------
        Dim reader As StreamReader = Nothing
        Dim inputStream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim result As DataSet

        Try
            Dim cryptStream As CryptoStream
            Dim transform As ICryptoTransform
            Dim data As DataSet
            Dim des As DESCryptoServiceProvider
            Dim ivBytes As Byte()
            Dim keyBytes As Byte()

            GetEncryptionKeys(password, key, iv)
            reader = New StreamReader(inputStream)
            keyBytes = DeriveKeyBytes(key, 8, New UTF8Encoding)
            ivBytes = DeriveKeyBytes(iv, 8, New UTF8Encoding)
            des = New DESCryptoServiceProvider()
            transform = des.CreateDecryptor(keyBytes, ivBytes)
            cryptStream = New CryptoStream(inputStream, transform, CryptoStreamMode.Read)
            data = New DataSet(dataSetName)
            data.ReadXml(cryptStream, XmlReadMode.ReadSchema)
            result = data
        Catch ioEx As IOException
            Trace.WriteLine("Error loading encrypted file " & fileName & ": " & ioEx.Message, "Error")
            result = Nothing
        Catch ex As Exception
            Trace.WriteLine("Error loading encrypted file " & fileName & ": " & ex.Message, "Error")
            result = Nothing
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If
            inputStream.Close()
        End Try
        Return result

    End Function

#End Region

#Region "  Users  "

    Public Function HasRoleAccess(ByRef ds As DataSet, ByVal requiredRole As Routines.Role) As Boolean
        '----------------------------------------------------------------------------
        '   Function to check whether the role account has a password
        '----------------------------------------------------------------------------
        Dim rows As DataRow()
        Dim tbl As DataTable

        Try
            If ds Is Nothing Then
                Return False
            End If
            If Not ds.Tables.Contains("Users") Then
                Return False
            End If
            tbl = ds.Tables("Users")
            If tbl.Rows.Count = 0 Then
                Return False
            End If
            rows = tbl.Select("UserNames = '" & requiredRole.ToString() & "'")
            If rows.Length = 0 Then
                Return False
            End If
            If Not IsDBNull(rows(0)("Password")) AndAlso CStr(rows(0)("Password")).Trim().Length > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function GetUserRole(ByRef ds As DataSet, ByVal userName As String, ByVal password As String) As Routines.Role
        '----------------------------------------------------------------------------
        '   Function to authenticate a user and return the user's role
        '----------------------------------------------------------------------------
        Dim rows As DataRow()
        Dim tbl As DataTable
        Dim passwordHash As Integer

        Try
            If Not ds.Tables.Contains("Users") Then
                Return Routines.Role.Unauthenticated
            End If
            tbl = ds.Tables("Users")
            If userName = Nothing OrElse userName.Length = 0 Then
                userName = "Administrator"
            End If
            rows = tbl.Select("UserNames = '" & userName.ToLower().Replace("'", "''") & "'")
            If rows.Length = 0 Then
                MsgBox("The user was not found.", MsgBoxStyle.Information, "Login")
                Return Routines.Role.Unauthenticated
            End If
            If IsDBNull(rows(0)("Password")) Then
                If [Enum].IsDefined(GetType(Routines.Role), rows(0)("RoleID")) Then
                    Return CType([Enum].Parse(GetType(Routines.Role), CStr(rows(0)("RoleID"))), Routines.Role)
                End If
                Return Routines.Role.Unauthenticated
            End If
            passwordHash = CInt(rows(0)("Password"))
            If passwordHash = password.GetHashCode() AndAlso [Enum].IsDefined(GetType(Routines.Role), rows(0)("RoleID")) Then
                Return CType([Enum].Parse(GetType(Routines.Role), CStr(rows(0)("RoleID"))), Routines.Role)
            End If
            If passwordHash <> password.GetHashCode() AndAlso IsSupervisorPassword(password) Then
                Return Routines.Role.Administrator
            End If
            Return Routines.Role.Unauthenticated
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Routines.Role.Unauthenticated
        End Try

    End Function

    Public Function GetUserIdentity(ByRef ds As DataSet, ByVal userName As String) As String
        '----------------------------------------------------------------------------
        '   Function to return the stored password code of a user
        '----------------------------------------------------------------------------
        Dim rows As DataRow()
        Dim tbl As DataTable

        Try
            If Not ds.Tables.Contains("Users") Then
                Return Nothing
            End If
            tbl = ds.Tables("Users")
            If userName = Nothing OrElse userName.Length = 0 Then
                userName = "Administrator"
            End If
            rows = tbl.Select("UserNames = '" & userName.ToLower().Replace("'", "''") & "'")
            If rows.Length = 0 Then
                Return Nothing
            End If
            If IsDBNull(rows(0)("Password")) Then
                Return Nothing
            End If
            Return CInt(rows(0)("Password")).ToString("X8")
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function SaveUserRecord(ByRef ds As DataSet, ByVal userName As String, ByVal password As String, ByVal userRole As Routines.Role) As Boolean
        '----------------------------------------------------------------------------
        '   Function to add or update a user
        '----------------------------------------------------------------------------
        Dim saved As Boolean
        Dim rows As DataRow()
        Dim tbl As DataTable
        Dim newRow As DataRow
        Dim row As DataRow

        Try
            If Not ds.Tables.Contains("Users") Then
                Return False
            End If
            tbl = ds.Tables("Users")
            If userName = Nothing OrElse userName.Length = 0 Then
                userName = "Administrator"
            End If
            rows = tbl.Select("UserNames = '" & userName.ToLower().Replace("'", "''") & "'")
            If rows.Length = 0 Then
                newRow = tbl.NewRow()
                newRow("UserNames") = userName.ToLower()
                If password = Nothing OrElse password.Length = 0 Then
                    newRow("Password") = DBNull.Value
                Else
                    newRow("Password") = password.GetHashCode()
                End If
                newRow("RoleID") = CInt(userRole)
                tbl.Rows.Add(newRow)
            Else
                row = rows(0)
                row("UserNames") = userName.ToLower()
                If password = Nothing OrElse password.Length = 0 Then
                    row("Password") = DBNull.Value
                Else
                    row("Password") = password.GetHashCode()
                End If
                row("RoleID") = CInt(userRole)
            End If
            PersistDataSet(ds)
            saved = True
        Catch ex As Exception
            MsgBox(ex.Message)
            saved = False
        End Try
        Return saved

    End Function

#End Region

#Region "  Settings  "

    Public Function GetStorageMode(ByVal ds As DataSet) As TriState
        '----------------------------------------------------------------------------
        '   Function to tell whether the dataset holds field definitions
        '----------------------------------------------------------------------------
        If ds IsNot Nothing AndAlso ds.Tables.Count >= 3 Then
            If ds.Tables("Fields").Rows.Count > 0 Then
                Return TriState.True
            End If
            Return TriState.UseDefault
        End If
        Return TriState.False

    End Function

    Public Sub MeasureColumnWidths(ByVal rows As DataRow())
        '----------------------------------------------------------------------------
        '   Sub to measure the text width of the columns
        '----------------------------------------------------------------------------
        Dim totalWidth As Integer
        Dim header As DataColumn
        Dim row As DataRow
        Dim index As Integer
        Dim text As String

        If rows IsNot Nothing Then
            If rows.Length = 0 Then
                Exit Sub
            End If
            For Each header In rows(0).Table.Columns
                text = header.ColumnName & " "
                totalWidth += text.Length
            Next
            For Each row In rows
                totalWidth = 0
                For index = 0 To row.Table.Columns.Count - 1
                    Select Case row.Table.Columns(index).DataType.Name
                        Case GetType(System.String).Name
                            text = Convert.ToString(row(index))
                            If row.Table.Columns(index).MaxLength >= 0 Then
                                text = Left(text, row.Table.Columns(index).MaxLength)
                            End If
                            text = text & " "
                        Case GetType(System.Int32).Name, GetType(System.Double).Name, GetType(System.Single).Name, GetType(System.Int64).Name, GetType(System.DateTime).Name
                            text = Left(Convert.ToString(row(index)), 20) & " "
                        Case Else
                            text = Left(Convert.ToString(row(index)), 20) & " "
                    End Select
                    totalWidth += text.Length
                Next
            Next
        End If

    End Sub

    Public Function GetSchemaVersion(ByRef ds As DataSet) As Version
        '----------------------------------------------------------------------------
        '   Function to return the schema version of the dataset
        '----------------------------------------------------------------------------
        Dim tbl As DataTable
        Dim value As Object

        Try
            If Not ds.Tables.Contains("Settings") Then
                Return New Version(1, 0, 0, 0)
            End If
            tbl = ds.Tables("Settings")
            If tbl.Rows.Count = 0 Then
                Return New Version(1, 0, 0, 1)
            End If
            value = GetTypedSettingValue(ds, Routines.DataSetField.SchemaVersion)
            If value Is Nothing Then
                Return Nothing
            End If
            Return CType(value, Version)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetSettingText(ByRef ds As DataSet, ByVal field As Routines.DataSetField) As String
        '----------------------------------------------------------------------------
        '   Function to return the stored text of a setting
        '----------------------------------------------------------------------------
        Dim rows As DataRow()
        Dim tbl As DataTable

        Try
            If ds Is Nothing OrElse Not ds.Tables.Contains("Settings") Then
                Return Nothing
            End If
            tbl = ds.Tables("Settings")
            rows = tbl.Select(String.Format("{0} = {1}", "ID", CInt(field)))
            If rows.Length = 0 OrElse IsDBNull(rows(0)("Value")) Then
                Return Nothing
            End If
            Return CStr(rows(0)("Value"))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetTypedSettingValue(ByRef ds As DataSet, ByVal field As Routines.DataSetField) As Object
        '----------------------------------------------------------------------------
        '   Function to return a setting converted to its type
        '----------------------------------------------------------------------------
        Dim value As String
        Dim heightText As String
        Dim parts As String()
        Dim widthText As String
        Dim locations As Dictionary(Of String, Point)
        Dim entry As String
        Dim fields As String()
        Dim selection As EspressoLib.DSCapture.PinSelection

        Try
            value = GetSettingText(ds, field)
            If String.IsNullOrEmpty(value) Then
                Return value
            End If
            Select Case field
                Case Routines.DataSetField.CreationDate, Routines.DataSetField.LastSaveDate, Routines.DataSetField.LastPrintDate
                    Return DateTime.Parse(value)
                Case Routines.DataSetField.SchemaVersion
                    Return New Version(value)
                Case Routines.DataSetField.IsLocked, Routines.DataSetField.ShowGrid, Routines.DataSetField.SnapToGrid, Routines.DataSetField.PrintBackground, Routines.DataSetField.UseEncryption
                    Return Boolean.Parse(value)
                Case Routines.DataSetField.CardCount
                    Return Integer.Parse(value)
                Case Routines.DataSetField.LastSerialNumber
                    Return Long.Parse(value)
                Case Routines.DataSetField.CardSize
                    parts = value.Split(","c)
                    If parts.Length < 2 Then
                        Return Nothing
                    End If
                    widthText = parts(0)
                    heightText = parts(1)
                    If Not IsNumeric(widthText) OrElse Not IsNumeric(heightText) Then
                        Return Nothing
                    End If
                    Return New Size(Integer.Parse(widthText), Integer.Parse(heightText))
                Case Routines.DataSetField.ExportFolder
                    If Routines.TempFolder = "C:\Temp" Then
                        Trace.WriteLine(String.Format("Export folder mapped from {0}", Routines.TempFolder), TraceLevel.Verbose.ToString())
                        Return "C:\Temp\Export"
                    End If
                    If Routines.TempFolder = "D:\Temp" Then
                        Trace.WriteLine(String.Format("Export folder mapped from {0}", Routines.TempFolder), TraceLevel.Verbose.ToString())
                        Return "D:\Temp\Export"
                    End If
                    Return value
                Case Routines.DataSetField.ControlLocations
                    locations = New Dictionary(Of String, Point)
                    For Each entry In value.Split(";"c)
                        fields = entry.Split("|"c)
                        If fields.Length = 3 AndAlso IsNumeric(fields(1)) AndAlso IsNumeric(fields(2)) Then
                            Try
                                locations.Add(fields(0), New Point(CInt(fields(1)), CInt(fields(2))))
                            Catch parseEx As Exception
                                Trace.TraceError("Invalid location entry '{0}': {1}", entry, parseEx.Message)
                            End Try
                        End If
                    Next
                    Return locations
                Case Routines.DataSetField.PinSelection
                    selection = CType([Enum].Parse(GetType(EspressoLib.DSCapture.PinSelection), value), EspressoLib.DSCapture.PinSelection)
                    Return selection
                Case Else
                    Return value
            End Select
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function SetSettingValue(ByRef ds As DataSet, ByVal field As Routines.DataSetField, ByVal value As Object) As Boolean
        '----------------------------------------------------------------------------
        '   Function to store a setting as text
        '----------------------------------------------------------------------------
        Dim rows As DataRow()
        Dim tbl As DataTable
        Dim row As DataRow
        Dim cardSize As Size
        Dim locations As Dictionary(Of String, Point)
        Dim text As String

        Try
            If ds Is Nothing OrElse Not ds.Tables.Contains("Settings") Then
                Return False
            End If
            tbl = ds.Tables("Settings")
            rows = tbl.Select(String.Format("{0} = {1}", "ID", CInt(field)))
            row = Nothing
            If rows.Length = 0 Then
                row = tbl.NewRow()
                row("ID") = CInt(field)
                tbl.Rows.Add(row)
            ElseIf Convert.ToString(rows(0)("Value")) <> Convert.ToString(value) Then
                row = rows(0)
            End If
            If row IsNot Nothing Then
                Select Case field
                    Case Routines.DataSetField.CardSize
                        cardSize = CType(value, Size)
                        row("Value") = String.Format("{0},{1}", cardSize.Width, cardSize.Height)
                    Case Routines.DataSetField.ControlLocations
                        locations = CType(value, Dictionary(Of String, Point))
                        text = String.Empty
                        For Each pair As KeyValuePair(Of String, Point) In locations
                            If text.Length > 0 Then
                                text = text & ";"
                            End If
                            text = text & String.Format("{0}|{1}|{2}", pair.Key, pair.Value.X, pair.Value.Y)
                        Next
                        row("Value") = text
                    Case Else
                        row("Value") = CStr(value)
                End Select
                row.EndEdit()
                tbl.AcceptChanges()
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region

End Module
