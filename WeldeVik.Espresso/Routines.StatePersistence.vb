Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports System.Runtime.InteropServices
Imports Xceed.FileSystem
Imports Xceed.Zip
Imports Xceed.Compression
Imports WeldeVik.Espresso.ISICrypto

Imports Espresso
Imports Espresso.Toolbar
Imports Espresso.Analysis
Imports Espresso.BackEnd.Data.Objects
Imports Espresso.Utils
Imports WeldeVik.Esp.Modify
Imports WeldeVik.Espresso.BackEnd.Data.Access.Files
Imports Espresso.BackEnd.Templates
Imports Espresso.Generate
Imports Espresso.BackEnd.rulesdns
Imports WeldeVik.Espresso.BackEnd.Common

Partial Module Routines

#Region "Common"

  Private Sub SaveEncryptedDataSet()

    If IsLicensed Then
      Return
    End If

    IsSaveRequired = True

    Dim outStream As FileStream
    Dim dataPath As String
    Dim dataFile As System.IO.FileInfo
    Dim memStream As MemoryStream

    Try

      Dim storedVersion As Object

      Try
        storedVersion = ReadSetting(AppDataSet)
        If storedVersion Is Nothing OrElse Not (CType(storedVersion, Version) >= AppVersion) Then
          WriteSetting(AppDataSet, DataSetField.EspressoVersion, AppVersion)
        End If

        WriteSetting(AppDataSet, DataSetField.LastRun, Now)
      Catch e As Exception

      End Try

      If AppDataSet IsNot Nothing Then AppDataSet.AcceptChanges()

      dataPath = Esp.Datafile
      dataFile = New System.IO.FileInfo(dataPath)

      dataPath = DefaultFilePath & Esp.GetMessage(1783)

      If IO.File.Exists(dataPath & Esp.GetMessage(1998)) Then
        EraseFile(dataPath & Esp.GetMessage(1998))
      End If

      outStream = New FileStream(dataPath & Esp.GetMessage(1998),
                           FileMode.Create, FileAccess.Write)

      Try

        memStream = New MemoryStream

        Dim serializer As New XmlSerializer(GetType(DataSet), Esp.GetMessage(221))

        serializer.Serialize(memStream, AppDataSet)

        Esp.RewindStream(memStream)

        Dim name As String = Esp.GetMessage(218)
        Dim ext As String = Esp.GetMessage(219)

        EncryptFile(Esp.GetMessage(1946), name, ext)

        CryptStream(memStream, outStream, ObscureString(name, 8, New System.Text.UTF8Encoding()),
                    ObscureString(ext, 8, New System.Text.UTF8Encoding()), CryptoMode.Encrypt)

        If outStream.CanWrite Then
          outStream.Flush()
        End If

        outStream.Close()
        outStream = Nothing

        If IO.File.Exists(dataPath) Then
          EraseFile(dataPath)
        End If

        MoveFiles(dataPath & Esp.GetMessage(1998), dataPath)

        EraseFile(dataPath & Esp.GetMessage(1998))

      Catch ex As Exception
        Ml(Esp.GetMessage(1952) & ex.Message)
        MsgBox(String.Format(Esp.GetMessage(1999), Application.ProductName, Application.ProductName,
                             ex.Message),
               MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, Esp.GetMessage(1954))

        If IO.File.Exists(dataPath & Esp.GetMessage(1998)) Then
          EraseFile(dataPath & Esp.GetMessage(1998))
        End If
      End Try

      memStream.Close()
      memStream = Nothing

    Catch ex As Exception

      MsgBox(Esp.GetMessage(1955) & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical,
             Esp.GetMessage(2000))

      Dim message() As String
      message = New String() {"", (New System.Diagnostics.StackFrame()).GetMethod().Name,
                              Esp.GetMessage(222), ex.StackTrace,
                              Esp.GetMessage(222), ex.Message}
      Ml(String.Concat(message))

    Finally

      If outStream IsNot Nothing Then
        outStream.Flush()
        outStream.Close()

        outStream = Nothing

      End If

      IsSaveRequired = False
      AppDataSet = Nothing
      IsDataLoaded = False
    End Try

  End Sub


#End Region

#Region "General Security Functions"

  Public Function PromptPassword(ByVal data As DataSet, ByVal target As Role,
                           Optional ByVal message As String = "Enter Password",
                           Optional ByVal parent As System.Windows.Forms.Form = Nothing) As Boolean

    Dim form As Login

    If IsPassword(data, target) Then

      form = New Login
      form.SetMode(message)

      form.SetMode(Login.LoginMode.Password)

      form.target = target.ToString

      Select Case form.ShowDialog(parent)

        Case DialogResult.OK

          If UsrTarget(data, form.Username(), form.Password()) = target Then

            Return True

          Else

            Return False

          End If

        Case Else

          Return False

      End Select
    Else

      Return True

    End If

  End Function


  Public Function ManagePassword(ByVal data As DataSet,
                              ByVal target As Role,
                              Optional ByVal parent As System.Windows.Forms.Form = Nothing) As Boolean

    Dim new_target As Role

    If data Is Nothing Then
      Return False
    End If

    If Esp.FindUser(data).Contains(Esp.GetMessage(209)) Then

      Dim form As Login

      form = New Login

      If IsPassword(data, target) Then

        form.SetMode(Login.LoginMode.ChangePassword)

      Else

        form.SetMode(Login.LoginMode.SetPassword)

      End If

      form.target = target.ToString

      If form.ShowDialog(parent) = DialogResult.OK Then
        Select Case form.GetLoginMode()

          Case Login.LoginMode.ChangePassword

            new_target = UsrTarget(data, form.Username, form.OldPassword)
            If new_target <> Role.Unauthenticated Then

              ChangePwd(data, form.Username, form.Password, new_target)

            Else

              MsgBox(Esp.GetMessage(2001), MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, Esp.GetMessage(2002))

              Return False

            End If

          Case Login.LoginMode.SetPassword

            ChangePwd(data, form.Username, form.Password, target)

        End Select

        If UsrTarget(data, Role.Administrator.ToString, form.Password) = Role.Administrator Then
          Return True
        End If

        If UsrTarget(data, Role.DataEntry.ToString, form.Password) = Role.DataEntry Then

          Return True

        End If

        Return False
      Else

        Return False

      End If
    Else

      Return True

    End If

  End Function


  Public Function ResetStates(ByVal espresso As EspressoState, ByVal data As DataState) As Boolean

    If IsLicensed Then

      Return False

    End If

    If espresso IsNot Nothing Then

      SaveState(espresso, LogFilePath)

    End If

    If data IsNot Nothing Then

      SaveDataState(data, DefaultFilePath)

    End If

  End Function

  Public Function SaveState(ByVal e As EspressoState, ByVal path As String) As Boolean

    Dim p_objfile_manual As FileStream

    If IsLicensed Then

      Return False

    End If

    Try

      If Not path.EndsWith(Esp.GetMessage(735)) Then

        path = path & Esp.GetMessage(735)

      End If

      Select Case CurrentState

        Case FormatKind.Xml

          Dim p_str_manualfile As String

          p_str_manualfile = path & Esp.UserName() & Esp.GetMessage(2003)

          If Esp.IsUnusedFile(p_str_manualfile) Then

            p_objfile_manual = New FileStream(
                                        p_str_manualfile, FileMode.Create, FileAccess.Write)
            Dim serializer As New XmlSerializer(GetType(EspressoState), Esp.GetMessage(221))

            serializer.Serialize(p_objfile_manual, e)

          Else

            Return False

          End If

        Case FormatKind.Soap

          Dim p_str_manualfile As String

          p_str_manualfile = path & Esp.UserName() & Esp.GetMessage(2004)

          If Esp.IsUnusedFile(p_str_manualfile) Then

            p_objfile_manual = New FileStream(
                                        p_str_manualfile, FileMode.Create, FileAccess.Write)
            Dim usoap As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter

            usoap.Serialize(p_objfile_manual, e)

          Else

            Return False

          End If

        Case FormatKind.Binary

          Dim p_str_manualfile As String

          p_str_manualfile = path & Esp.UserName() & Esp.GetMessage(2005)

          If Esp.IsUnusedFile(p_str_manualfile) Then
            p_objfile_manual = New FileStream(
                                        p_str_manualfile, FileMode.Create, FileAccess.Write)
            Dim ubin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            ubin.Serialize(p_objfile_manual, e)

          Else

            Return False


          End If

      End Select

      p_objfile_manual.Flush()
      p_objfile_manual.Close()
      p_objfile_manual = Nothing
      Return True

    Catch ex As Exception

      Dim message() As String
      message = New String() {"", (New System.Diagnostics.StackFrame()).GetMethod().Name,
                              Esp.GetMessage(222), ex.StackTrace,
                              Esp.GetMessage(222), ex.Message}
      Ml(String.Concat(message))

      Return False

    Finally

      If p_objfile_manual IsNot Nothing Then
        p_objfile_manual.Flush()
        p_objfile_manual.Close()
        p_objfile_manual = Nothing
      End If

    End Try
  End Function

  Public Function SaveDataState(ByVal d As DataState, ByVal path As String) As Boolean

    Dim objfile_filecontent As FileStream

    If IsLicensed Then

      Return False

    End If

    Try

      If Not path.EndsWith(Esp.GetMessage(735)) Then

        path = path & Esp.GetMessage(735)

      End If

      Dim p_str_backupfile As String

      p_str_backupfile = path & Esp.GetMessage(2006)

      If Esp.IsUnusedFile(p_str_backupfile) Then

        objfile_filecontent = New FileStream(p_str_backupfile, FileMode.Create, FileAccess.Write)
        Dim p_objser_binaryfile As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        p_objser_binaryfile.Serialize(objfile_filecontent, d)
        objfile_filecontent.Flush()
        objfile_filecontent.Close()
        objfile_filecontent = Nothing

        Return True

      Else

        Return False

      End If

    Catch ex As Exception

      Dim message() As String
      message = New String() {"", (New System.Diagnostics.StackFrame()).GetMethod().Name,
                              Esp.GetMessage(222), ex.StackTrace,
                              Esp.GetMessage(222), ex.Message}
      Ml(String.Concat(message))

      Return False

    Finally

      If objfile_filecontent IsNot Nothing Then
        objfile_filecontent.Flush()
        objfile_filecontent.Close()
        objfile_filecontent = Nothing
      End If

    End Try

  End Function

  Public Sub LoadStates(ByRef espresso As EspressoState, ByRef data As DataState)

    LoadState(espresso, LogFilePath)
    LoadDataState(data, DefaultFilePath)

  End Sub

  Public Sub LoadState(ByRef espresso As EspressoState, ByVal path As String)

    Dim p_objfile_manual As FileStream

    Try

      Ml(Esp.GetMessage(2007) & Esp.UserName() & Esp.GetMessage(750))

      If Not path.EndsWith(Esp.GetMessage(735)) Then

        path = path & Esp.GetMessage(735)

      End If

      Select Case CurrentState

        Case FormatKind.Xml

          Dim p_str_manualfile As String

          p_str_manualfile = path & Esp.UserName() & Esp.GetMessage(2003)

          Ml(Esp.GetMessage(2008) & p_str_manualfile)

          If IO.File.Exists(p_str_manualfile) Then

            Ml(Esp.GetMessage(2009))

            p_objfile_manual = New FileStream(p_str_manualfile, FileMode.Open, FileAccess.Read)
            Dim unpack As New XmlSerializer(GetType(EspressoState), Esp.GetMessage(221))

            espresso = CType(unpack.Deserialize(p_objfile_manual), EspressoState)

            p_objfile_manual.Close()
            p_objfile_manual = Nothing

            Ml(Esp.GetMessage(2010))


          Else

            Ml(Esp.GetMessage(2011))
            espresso = New EspressoState

          End If


        Case FormatKind.Soap

          Dim p_str_manualfile As String
          Dim usoap As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter

          p_str_manualfile = path & Esp.UserName() & Esp.GetMessage(2004)

          Ml(Esp.GetMessage(2008) & p_str_manualfile)

          If IO.File.Exists(p_str_manualfile) Then

            Ml(Esp.GetMessage(2009))

            p_objfile_manual = New FileStream(p_str_manualfile, FileMode.Open, FileAccess.Read)

            espresso = CType(usoap.Deserialize(p_objfile_manual), EspressoState)

            p_objfile_manual.Close()
            p_objfile_manual = Nothing

            Ml(Esp.GetMessage(2010))

          Else

            Ml(Esp.GetMessage(2011))
            espresso = New EspressoState

          End If

        Case FormatKind.Binary

          Dim p_str_manualfile As String
          Dim ubin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

          p_str_manualfile = path & Esp.UserName() & Esp.GetMessage(2005)

          Ml(Esp.GetMessage(2008) & p_str_manualfile)

          If IO.File.Exists(p_str_manualfile) Then

            Ml(Esp.GetMessage(2009))

            p_objfile_manual = New FileStream(p_str_manualfile, FileMode.Open, FileAccess.Read)

            espresso = CType(ubin.Deserialize(p_objfile_manual), EspressoState)

            p_objfile_manual.Close()
            p_objfile_manual = Nothing

            Ml(Esp.GetMessage(2010))

          Else

            Ml(Esp.GetMessage(2011))
            espresso = New EspressoState

          End If

      End Select

    Catch ex As Exception
      Ml(Esp.GetMessage(396) & ex.Message)

      Dim message() As String
      message = New String() {"", (New System.Diagnostics.StackFrame()).GetMethod().Name,
                              Esp.GetMessage(222), ex.StackTrace,
                              Esp.GetMessage(222), ex.Message}
      Ml(String.Concat(message))

      espresso = New EspressoState()

    Finally

      If p_objfile_manual IsNot Nothing Then
        p_objfile_manual.Close()
        p_objfile_manual = Nothing
      End If

      Ml(Esp.GetMessage(2012))

    End Try

  End Sub

  Public Sub LoadDataState(ByRef data As DataState, ByVal path As String)

    Dim dataStream As FileStream

    Try

      If Not path.EndsWith(Esp.GetMessage(735)) Then

        path = path & Esp.GetMessage(735)

      End If


      Dim ubin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

      Dim dataFilePath As String = path & Esp.GetMessage(2006)

      If IO.File.Exists(dataFilePath) Then

        dataStream = New FileStream(dataFilePath, FileMode.Open, FileAccess.Read)
        data = CType(ubin.Deserialize(dataStream), DataState)
        dataStream.Close()

        dataStream = Nothing

      Else

        data = New DataState()

      End If

    Catch ex As Exception

      Dim message() As String
      message = New String() {"", (New System.Diagnostics.StackFrame()).GetMethod().Name,
                              Esp.GetMessage(222), ex.StackTrace,
                              Esp.GetMessage(222), ex.Message}
      Ml(String.Concat(message))

      data = New DataState()

    Finally

      If dataStream IsNot Nothing Then
        dataStream.Close()
        dataStream = Nothing
      End If

    End Try

  End Sub

  Public Function CreateProtectedArchive(ByVal iNamespace As String, ByVal c_filename As String,
                                  ByVal p_str_comment As String, ByVal p_str_Prefix As String,
                                  ByVal datatype As String,
                                  Optional ByRef parent As System.Windows.Forms.Form = Nothing,
                                  Optional ByVal encrypt As Boolean = False) As Boolean
    Dim response As Boolean

    Dim p_objza_apr As Xceed.Zip.ZipArchive

    Dim objfile_filecontent As Xceed.FileSystem.DiskFile

    Dim p_obj_securefolder As Xceed.FileSystem.DiskFolder
    Dim p_lng_foldersize As Long

    Dim p_obj_memoryfolder As MemoryFolder

    LogStart(Esp.GetMessage(2013))

    Try

      ActiveForm = parent

      response = OpenPopup(Esp.GetMessage(1237), Esp.GetMessage(2014), 0,
        PopupProgress.ProgressMode.Indeterminate, False, parent)

      If Not iNamespace.EndsWith(Esp.GetMessage(735)) Then

        iNamespace = iNamespace & Esp.GetMessage(735)

      End If


      objfile_filecontent = New DiskFile(c_filename)

      If objfile_filecontent.Exists Then
        objfile_filecontent.Delete()

      End If

      p_objza_apr = New ZipArchive(objfile_filecontent)

      p_obj_securefolder = New DiskFolder(iNamespace)

      p_lng_foldersize = GetDirectorySize(iNamespace, True)

      If response Then
        Esp.UpdateStatus(Esp.GetMessage(2015), "")
      End If

      Try

        If Not IsDirectoryLargerThan(c_filename, p_lng_foldersize) Then

          If MsgBox(Esp.GetMessage(2016),
                    MsgBoxStyle.OkCancel, Esp.UserName()) = MsgBoxResult.Cancel Then

            Return False

          End If

        End If
      Finally
      End Try

      Dim zipHash As New Xheo.Licensing.LicenseValuesCollection
      zipHash.Add(Esp.GetMessage(2017), Esp.ObscureString(Esp.UserName()))
      zipHash.Add(Esp.GetMessage(1872), Esp.ObscureString(Esp.LoginName()))
      zipHash.Add(Esp.GetMessage(2018), p_str_comment)
      zipHash.Add(Esp.GetMessage(2019), p_str_Prefix)
      zipHash.Add(Esp.GetMessage(2020), datatype)

      If p_lng_foldersize < 10000000 Then
        p_obj_memoryfolder = New MemoryFolder
        p_objza_apr.TempFolder = p_obj_memoryfolder

      End If


      If response Then
        Esp.UpdateStatus(Esp.GetMessage(2021), "")
      End If

      p_objza_apr.BeginUpdate()

      p_objza_apr.Comment = Esp.ValuesToString(zipHash)

      If encrypt Then
        p_objza_apr.DefaultCompressionMethod = CompressionMethod.Deflated64

        p_objza_apr.DefaultCompressionLevel = CompressionLevel.Normal

        p_obj_securefolder.CopyFilesTo(FileEvents, Esp.GetMessage(1237), p_objza_apr, True, True,
                        Esp.GetMessage(890))

      Else

        p_objza_apr.DefaultCompressionMethod = CompressionMethod.Stored
        p_objza_apr.DefaultCompressionLevel = CompressionLevel.None
        p_obj_securefolder.CopyFilesTo(Routines.FileEvents, Esp.GetMessage(2022), p_objza_apr, True, True,
                          Esp.GetMessage(890))

      End If


      If response Then
        Esp.UpdateStatus(Esp.GetMessage(2023), "")
      End If


      p_objza_apr.EndUpdate()

      zipHash = Nothing


      If response Then
        Esp.UpdateStatus(Esp.GetMessage(2024), "")
      End If

      Dim bSucceeded As Boolean = CopyZipEntries(p_obj_securefolder, p_objza_apr, parent)

      p_obj_memoryfolder = Nothing
      p_objza_apr = Nothing
      p_obj_securefolder = Nothing

      Return bSucceeded

    Catch ex As System.Reflection.TargetInvocationException

      If (ex.InnerException IsNot Nothing) AndAlso ex.InnerException.Message.StartsWith(Esp.GetMessage(2025)) Then
        ' Do nothing -- this particular exception can be ignored
      Else
        MsgBox(Esp.GetMessage(2026) & ex.Message,
               MsgBoxStyle.OkOnly)
      End If
      Return False

    Catch ex As Exception

      MsgBox(Esp.GetMessage(2026) & ex.Message,
             MsgBoxStyle.OkOnly)

      Return False

    Finally

      If objfile_filecontent IsNot Nothing Then
        objfile_filecontent = Nothing
      End If

      If IsInitialized Then
        Esp.NotifyUser("")
        IsInitialized = False
      End If

      If response Then
        Esp.NotifyUser("")
        response = False
      End If

      ActiveForm = Nothing

    End Try

  End Function


  Public Function CreateArchiveWithRetry(ByVal p_str_dirpath As String, ByVal c_filename As String,
                                  Optional ByRef parent As System.Windows.Forms.Form = Nothing) As Boolean

    Dim m As Integer = 0

    Do While Not ExtractArchive(p_str_dirpath, c_filename, parent, Nothing)
      m += 1

      If m > 0 AndAlso
        MsgBox(String.Format(Esp.GetMessage(2027), Application.ProductName, Application.ProductName, Esp.GetMessage(2028)),
               MsgBoxStyle.OkCancel Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
               Esp.GetMessage(2029)) = MsgBoxResult.Cancel Then

        Return False

      End If

    Loop

    Return True

  End Function

#End Region

End Module
