' Supports the licensing and storage side of the program. It checks how near a license is to its
' expiry and shows a SupportReminder dialog, validates and formats license keys, derives a short
' time-dependent key from a value, and turns a title plus a rectangle into text and back. It also
' writes a DataSet to an encrypted file through a temporary path that is then moved over the
' target. The methods share module state: CheckLicenseExpiry sets DaysRemaining and IsExpired, and
' SaveDataSet reads and resets IsSaveRequired and waits on WorkerThread before writing.
' ExtractTitle and ExtractBounds both go through Host.BoundsReader.bek, whose arguments match
' ParseBounds.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports Xheo.Licensing

Partial Friend Module Routines
#Region "Variables"

#End Region
    ''' <summary>
    ''' Returns True only when the license is past expiry and the mode's limit threshold has been
    ''' crossed. Otherwise it returns False, showing the reminder dialog or not as the branches
    ''' below decide. Nothing happens unless the license lookup under key 73 yields a non-empty
    ''' value; that value is parsed as a date using the culture named by lookup 74. The value is
    ''' read again at each use rather than cached, and the same pattern repeats for every optional
    ''' field below.
    ''' </summary>
    Public Function CheckLicenseExpiry(ByVal license As ExtendedLicense, ByVal mode As LicenseCheckMode, ByVal force As Boolean) As Boolean
        Dim reminder As SupportReminder
        If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(73)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(73))) > 0 Then
            Dim expiry As DateTime = DateTime.Parse(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(73)), New CultureInfo(Host.NativeIntFactory.bch.Invoke(74), False))
            ' The check window opens 14 days before expiry. For example, an expiry 20 days away
            ' returns False without touching DaysRemaining, while one 10 days away continues.
            If DateTime.UtcNow.AddDays(14).CompareTo(expiry) > 0 Then
                ' Subtract(...).Days truncates toward zero. An expiry 3 days 18 hours away gives
                ' 3, and one 2 days 6 hours past gives -2.
                DaysRemaining = expiry.Subtract(DateTime.UtcNow).Days
                Host.ErrorReporter.axr.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bci.Invoke(DaysRemaining), Host.NativeIntFactory.bch.Invoke(1917)))
                ' Truncation makes anything from just under a day before expiry to just under a
                ' day after it read 0. A negative hour part means the moment has passed, so -1
                ' marks "expired today" apart from "last day".
                If DaysRemaining = 0 AndAlso expiry.Subtract(DateTime.UtcNow).Hours < 0 Then
                    DaysRemaining = -1
                End If
                ' Declared before the Try so the Catch can return whatever had been decided when
                ' the failure happened. The default is False.
                Dim isOverdue As Boolean = False
                Try
                    reminder = New SupportReminder
                    ' The reminder is given the day count before any texts, and it is created for
                    ' every path past this point. The Finally disposes it even when a branch below
                    ' returns early without showing it.
                    Host.GridRowRemover.dyz.Invoke(reminder, DaysRemaining)
                    ' Each of these three optional fields is applied only when the license returns
                    ' a value for its lookup. A missing field leaves that part of the reminder at
                    ' its own default.
                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1918)) IsNot Nothing Then Host.ItemHandleSet.epz.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1918))))
                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1919)) IsNot Nothing Then Host.ItemHandleSet.eqa.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1919))))
                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1920)) IsNot Nothing Then Host.ItemHandleSet.eqb.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1920))))
                    ' The four thresholds are read only once the expiry moment is strictly in the
                    ' past. Before that, only the mode decides the outcome.
                    If DateTime.UtcNow.CompareTo(expiry) > 0 Then
                        IsExpired = True
                        Dim trialReminderDays, paidReminderDays, paidLimitDays, trialLimitDays As Integer
                        ' Thresholds are stored as positive day counts and negated so they compare
                        ' against a negative DaysRemaining. For example, a stored 30 becomes -30,
                        ' and a license 31 days past expiry (-31) is below it. A missing or empty
                        ' field becomes Int32.MinValue, which no Integer can be below, so that
                        ' threshold never fires.
                        If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1921)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1921))) > 0 Then
                            trialReminderDays = -Host.NumberConverter.cbc.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1921)))
                        Else
                            trialReminderDays = Int32.MinValue
                        End If
                        If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1922)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1922))) > 0 Then
                            paidReminderDays = -Host.NumberConverter.cbc.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1922)))
                        Else
                            paidReminderDays = Int32.MinValue
                        End If
                        If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1923)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1923))) > 0 Then
                            paidLimitDays = -Host.NumberConverter.cbc.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1923)))
                        Else
                            paidLimitDays = Int32.MinValue
                        End If
                        If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1924)) IsNot Nothing AndAlso Host.ApiHandleSet.ehk.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1924))) > 0 Then
                            trialLimitDays = -Host.NumberConverter.cbc.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1924)))
                        Else
                            trialLimitDays = Int32.MinValue
                        End If
                        ' Limit is tested before reminder, so a license past both thresholds gets
                        ' the limit texts and counts as overdue. Example: limit 30 and reminder 7
                        ' become -30 and -7. At DaysRemaining -10, only the reminder branch
                        ' matches and the result is False; at -40, the limit branch wins and the
                        ' result is True.
                        Select Case mode
                            Case LicenseCheckMode.Trial
                                ' A trial that is past expiry but above both thresholds matches
                                ' neither branch. It still falls through to the dialog with no
                                ' extra texts and returns False.
                                If DaysRemaining < trialLimitDays Then
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1925)) IsNot Nothing Then Host.ItemHandleSet.eqc.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1925))))
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1926)) IsNot Nothing Then Host.ItemHandleSet.eqd.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1926))))
                                    isOverdue = True
                                ElseIf DaysRemaining < trialReminderDays Then
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1927)) IsNot Nothing Then Host.ItemHandleSet.eqc.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1927))))
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1928)) IsNot Nothing Then Host.ItemHandleSet.eqd.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1928))))
                                    isOverdue = False
                                End If
                            ' Corporate and Student share the paid thresholds. Unlike Trial, they
                            ' skip the dialog entirely when neither threshold is crossed.
                            Case LicenseCheckMode.Corporate, LicenseCheckMode.Student
                                If DaysRemaining < paidLimitDays Then
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1929)) IsNot Nothing Then Host.ItemHandleSet.eqc.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1929))))
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1930)) IsNot Nothing Then Host.ItemHandleSet.eqd.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1930))))
                                    isOverdue = True
                                ElseIf DaysRemaining < paidReminderDays Then
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1931)) IsNot Nothing Then Host.ItemHandleSet.eqc.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1931))))
                                    If Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1932)) IsNot Nothing Then Host.ItemHandleSet.eqd.Invoke(reminder, Host.ModuleHandleSet.bme.Invoke(Host.FileReader.dtv.Invoke(Host.LicenseKeys.eby.Invoke(license), Host.NativeIntFactory.bch.Invoke(1932))))
                                    isOverdue = False
                                Else
                                    Return False
                                End If
                            ' These modes never show a reminder once expired, although IsExpired
                            ' has already been set to True above.
                            Case LicenseCheckMode.Personal, LicenseCheckMode.Professional, LicenseCheckMode.Site, LicenseCheckMode.Perpetual
                                Return False
                        End Select
                    Else
                        ' Before the expiry moment, inside the 14-day window, only Trial shows the
                        ' dialog, and it never counts as overdue there.
                        Select Case mode
                            Case LicenseCheckMode.Trial
                                isOverdue = False
                            Case Else
                                Return False
                        End Select
                    End If
                    ' The dialog is shown before the result is returned. Any exception it raises
                    ' is caught below and the isOverdue value already decided is returned.
                    Host.DialogRunner.bts.Invoke(reminder)
                    Return isOverdue
                Catch ex As Exception
                    Return isOverdue
                Finally
                    ' Runs on every exit from the Try, including early Returns, so the reminder is
                    ' always handed to the cleanup call once it exists.
                    If reminder IsNot Nothing Then Host.ComponentServices.aqd.Invoke(reminder)
                End Try
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Passes each name that Host.Splitter2.bck returns for the AppEnvironment location and lookup
    ''' 96 to ErrorReporter.axv. SaveDataSet uses the same call to clear a path before moving a file
    ''' onto it. The first failure ends the loop and is logged once, so any later names are left
    ''' untouched.
    ''' </summary>
    Public Sub DeleteTempFiles()
        Try
            For Each fileName As String In Host.Splitter2.bck.Invoke(Host.AppEnvironment.eke.Invoke(), Host.NativeIntFactory.bch.Invoke(96))
                Host.ErrorReporter.axv.Invoke(fileName)
            Next
        Catch ex As Exception
            Host.ErrorReporter.axq.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(1933), Host.ModuleHandleSet.bmd.Invoke(ex)))
        End Try
    End Sub
    ''' <summary>
    ''' Compares value with a string kept on MainForm after that string has been passed through
    ''' PathHelpers.aoo. A missing or empty stored value, or a failing transform, gives False rather
    ''' than an exception. The comparison passes False as its last argument, the same as every other
    ''' ComparisonHelper.bel call in this module.
    ''' </summary>
    Friend Function MatchesStoredHash(ByVal value As String) As Boolean
        Dim stored As String = Host.ModuleHandleSet.bpm.Invoke(MainForm)
        If Host.ComparisonHelper.bel.Invoke(stored, Nothing, False) = 0 OrElse Host.ApiHandleSet.ehk.Invoke(stored) = 0 Then
            Return False
        End If
        Try
            stored = Host.PathHelpers.aoo.Invoke(stored)
        Catch ex As Exception
            Return False
        End Try
        Return (Host.ComparisonHelper.bel.Invoke(value, stored, False) = 0)
    End Function
    ''' <summary>
    ''' Builds an up-to-eight-character key from value mixed with the current UTC time formatted by
    ''' lookup 1934. The same input gives a different key whenever that formatted time changes. A
    ''' null or empty value, or any failure, returns Nothing.
    ''' </summary>
    Friend Function ComputeShortHash(ByVal value As String) As String
        If Host.ComparisonHelper.bel.Invoke(value, Nothing, False) = 0 OrElse Host.ApiHandleSet.ehk.Invoke(value) = 0 Then
            Return Nothing
        End If
        Try
            Dim provider As New MD5CryptoServiceProvider
            ' Both the value and the time text are encoded with the same EncodingProvider encoding
            ' before hashing.
            Dim bytes As Byte() = Host.HashComputer.dgl.Invoke(provider, Host.ByteConverter.dil.Invoke(Host.EncodingProvider.cgb.Invoke(), value))
            Dim dateBytes As Byte() = Host.HashComputer.dgl.Invoke(provider, Host.ByteConverter.dil.Invoke(Host.EncodingProvider.cgb.Invoke(), Host.Clock.dqm.Invoke().ToUniversalTime().ToString(Host.NativeIntFactory.bch.Invoke(1934))))
            Dim position As Integer = 0
            ' Both MD5 digests are 16 bytes, so the XOR covers indexes 0 through 15 in place in
            ' bytes, whichever of the two lengths MathOps.com picks.
            Dim lastPosition As Integer = (Host.MathOps.com.Invoke(bytes.Length, dateBytes.Length) - 1)
            Do While (position <= lastPosition)
                bytes(position) = CByte((bytes(position) Xor dateBytes(position)))
                position += 1
            Loop
            ' Base64 of 16 bytes is 24 characters, including padding. Only letters and digits are
            ' kept below, which drops '+', '/' and '='.
            Dim encoded As String = Host.Base64Converter.dib.Invoke(bytes)
            Dim key As String = String.Empty
            Dim index As Integer = 0
            Dim lastIndex As Integer = (Host.ApiHandleSet.ehk.Invoke(encoded) - 1)
            Do While (index <= lastIndex)
                If Char.IsLetterOrDigit(Host.CharAccessor.dtq.Invoke(encoded, index)) Then
                    key = Host.StringOps.bhu.Invoke(key, Host.CharFormatter.dtk.Invoke(Host.CharAccessor.dtq.Invoke(encoded, index)))
                    ' Stops as soon as eight characters are collected. If the encoded text had
                    ' fewer than eight letters and digits, the shorter key is returned as is.
                    If (Host.ApiHandleSet.ehk.Invoke(key) >= 8) Then
                        Exit Do
                    End If
                End If
                index += 1
            Loop
            Return key
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Produces a grouped key. Dashes are stripped first so an already-grouped key can be
    ''' regrouped, and lookup 291 is used as the group separator. Keys whose version is below the
    ''' version built from lookup 1935 get 5-character groups. Newer keys get groups of 8, 5, 5 and
    ''' then the rest. Any exception returns Nothing.
    ''' </summary>
    Public Function FormatLicenseKey(ByVal key As String, ByVal keyVersion As Version) As String
        Try
            Dim builder As StringBuilder
            Dim position As Integer
            ' The key is passed through ModuleHandleSet.bmn and then bmb before any character
            ' work. The 'o', 'i' and 'l' replacements below rely on whatever form those two calls
            ' leave it in.
            key = Host.ModuleHandleSet.bmb.Invoke(Host.ModuleHandleSet.bmn.Invoke(key))
            Do While (Host.CharLocator.cxi.Invoke(key, "-"c) > -1)
                ' Removes one dash per pass, searching again each time, until none remain.
                key = Host.StringCutter.awx.Invoke(key, Host.CharLocator.cxi.Invoke(key, "-"c), 1)
            Loop
            builder = New StringBuilder((Host.ApiHandleSet.ehk.Invoke(key) + 4))
            If (Host.VersionComparer.cpm.Invoke(keyVersion, New Version(Host.NativeIntFactory.bch.Invoke(1935))) < 0) Then
                ' In older keys the letters o, i and l are read as the digits 0, 1 and 1.
                key = Host.CharSanitizer.dzm.Invoke(key, "o"c, "0"c)
                key = Host.CharSanitizer.dzm.Invoke(key, "i"c, "1"c)
                key = Host.CharSanitizer.dzm.Invoke(key, "l"c, "1"c)
                Dim start As Integer = 0
                ' Full groups are taken while at least 10 characters remain from the current
                ' position, and the final 5 are then taken from the end. For a 20-character key,
                ' positions 0, 5 and 10 give three groups plus separators, and characters 15 to 19
                ' close it. The result is four groups of five.
                Dim lastStart As Integer = (Host.ApiHandleSet.ehk.Invoke(key) - 10)
                position = start
                Do While (position <= lastStart)
                    Host.BuilderAppender.bll.Invoke(builder, Host.StringCutter.aww.Invoke(key, position, 5))
                    Host.BuilderAppender.bll.Invoke(builder, Host.NativeIntFactory.bch.Invoke(291))
                    position += 5
                Loop
                Host.BuilderAppender.bll.Invoke(builder, Host.StringCutter.aww.Invoke(key, (Host.ApiHandleSet.ehk.Invoke(key) - 5), 5))
            Else
                ' Example for a 25-character key: characters 0-7, 8-12, 13-17, and then 18-24 as a
                ' tail of seven.
                Host.BuilderAppender.bll.Invoke(builder, Host.StringCutter.aww.Invoke(key, 0, 8))
                Host.BuilderAppender.bll.Invoke(builder, Host.NativeIntFactory.bch.Invoke(291))
                Host.BuilderAppender.bll.Invoke(builder, Host.StringCutter.aww.Invoke(key, 8, 5))
                Host.BuilderAppender.bll.Invoke(builder, Host.NativeIntFactory.bch.Invoke(291))
                Host.BuilderAppender.bll.Invoke(builder, Host.StringCutter.aww.Invoke(key, 13, 5))
                Host.BuilderAppender.bll.Invoke(builder, Host.NativeIntFactory.bch.Invoke(291))
                Host.BuilderAppender.bll.Invoke(builder, Host.StringTail.ekt.Invoke(key, 18))
            End If
            ' The builder's text goes through bnp and then bno before it is returned, the same bno
            ' call ValidateLicenseKey uses on its inputs.
            Return Host.ModuleHandleSet.bno.Invoke(Host.ModuleHandleSet.bnp.Invoke(builder))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks a key laid out as three seed characters, two hexadecimal check characters, and a body
    ''' from index 5 onward. A key that Host.VersionParser.cov cannot turn into text fails at once.
    ''' </summary>
    Public Function ValidateLicenseKey(ByRef key As String, ByRef keyType As String) As Boolean
        Dim normalized As String = Host.VersionParser.cov.Invoke(key, New Version(1, 0, 0, 0))
        If normalized Is Nothing Then Return False
        normalized = Host.ModuleHandleSet.bno.Invoke(normalized)
        Do While (Host.CharLocator.cxi.Invoke(normalized, "-"c) > -1)
            normalized = Host.StringCutter.awx.Invoke(normalized, Host.CharLocator.cxi.Invoke(normalized, "-"c), 1)
        Loop
        ' The body is everything from index 5 after dash removal. The check characters are the two
        ' at indexes 3 and 4.
        Dim body As String = Host.StringTail.ekt.Invoke(normalized, 5)
        Dim checkDigits As String = Host.StringCutter.aww.Invoke(normalized, 3, 2)
        ' The check characters must equal the last two characters of the body's cbb value,
        ' formatted with lookup 1531. Both sides are passed through bno before comparing.
        If (Host.ComparisonHelper.bel.Invoke(Host.ModuleHandleSet.bno.Invoke(checkDigits), Host.ModuleHandleSet.bno.Invoke(Host.StringTail.ekt.Invoke(Host.NumberConverter.cbb.Invoke(body).ToString(Host.NativeIntFactory.bch.Invoke(1531)), (Host.ApiHandleSet.ehk.Invoke(Host.NumberConverter.cbb.Invoke(body).ToString(Host.NativeIntFactory.bch.Invoke(1531))) - 2))), False) <> 0) Then
            Return False
        End If
        Dim seed As String
        ' Each known keyType selects its own starting seed. An unrecognised keyType goes to the
        ' fallback below.
        Dim selectedType As String = keyType
        If (Host.ComparisonHelper.bel.Invoke(selectedType, Host.NativeIntFactory.bch.Invoke(1731), False) = 0) Then
            seed = Host.NativeIntFactory.bch.Invoke(1936)
        Else
            If (Host.ComparisonHelper.bel.Invoke(selectedType, Host.NativeIntFactory.bch.Invoke(1734), False) = 0) Then
                seed = Host.NativeIntFactory.bch.Invoke(1937)
            Else
                If (Host.ComparisonHelper.bel.Invoke(selectedType, Host.NativeIntFactory.bch.Invoke(1732), False) = 0) Then
                    seed = Host.NativeIntFactory.bch.Invoke(1938)
                Else
                    If (Host.ComparisonHelper.bel.Invoke(selectedType, Host.NativeIntFactory.bch.Invoke(1733), False) = 0) Then
                        seed = Host.NativeIntFactory.bch.Invoke(1939)
                    Else
                        ' The fallback tries each known type against the original key through
                        ' KeyMatcher.dtj, in the order 1731, 1732, 1733, 1734. On the first match
                        ' it writes that type back through the ByRef keyType and returns True
                        ' without the seed-chain test below.
                        Dim knownTypes As String() = New String() {Host.NativeIntFactory.bch.Invoke(1731), Host.NativeIntFactory.bch.Invoke(1732), Host.NativeIntFactory.bch.Invoke(1733), Host.NativeIntFactory.bch.Invoke(1734)}
                        For Each candidate As String In knownTypes
                            If Host.KeyMatcher.dtj.Invoke(key, candidate) Then
                                keyType = candidate
                                Return True
                            End If
                        Next
                        Return False
                    End If
                End If
            End If
        End If
        ' The check characters are read as hexadecimal. Characters that are not hex make
        ' Integer.Parse throw, and nothing here catches it. The loop then runs rounds + 1 times:
        ' for "1A", rounds is 26 and the seed is rehashed 27 times.
        Dim rounds As Integer = Integer.Parse(checkDigits, NumberStyles.HexNumber)
        Dim round As Integer = 0
        Do While (round <= rounds)
            seed = Host.NumberConverter.cbb.Invoke(seed).ToString(Host.NativeIntFactory.bch.Invoke(1531))
            round += 1
        Loop
        ' Keeps the seed's last three characters, which must match the first three characters of
        ' the normalised key.
        seed = Host.ModuleHandleSet.bno.Invoke(Host.StringTail.ekt.Invoke(seed, (Host.ApiHandleSet.ehk.Invoke(seed) - 3)))
        If (Host.ComparisonHelper.bel.Invoke(seed, Host.StringCutter.aww.Invoke(normalized, 0, 3), False) <> 0) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Joins the title and the rectangle's X, Y, Width and Height, with lookup 224 after the title
    ''' and lookup 242 between the numbers. Each number is formatted by SingleFormatter.cld.
    ''' </summary>
    Public Function SerializeBounds(ByVal title As String, ByVal bounds As RectangleF) As String
        Return Host.ArrayConverter.bhx.Invoke(New String() {title, Host.NativeIntFactory.bch.Invoke(224), Host.SingleFormatter.cld.Invoke(bounds.X), Host.NativeIntFactory.bch.Invoke(242), Host.SingleFormatter.cld.Invoke(bounds.Y), Host.NativeIntFactory.bch.Invoke(242), Host.SingleFormatter.cld.Invoke(bounds.Width), Host.NativeIntFactory.bch.Invoke(242), Host.SingleFormatter.cld.Invoke(bounds.Height)})
    End Function
    ''' <summary>
    ''' Splits text into a title and a rectangle. For example, "Main:10;20;300;400" gives title
    ''' "Main" and bounds (10, 20, 300, 400).
    ''' </summary>
    Public Sub ParseBounds(ByVal text As String, ByRef title As String, ByRef bounds As RectangleF)
        Dim parts() As String

        ' The title is cut at the colon only when the colon sits beyond index 2, meaning at least
        ' three characters precede it. Otherwise the whole text becomes the title.
        If Host.CharLocator.cxi.Invoke(text, ":"c) > 2 Then
            title = Host.StringCutter.aww.Invoke(text, 0, Host.CharLocator.cxh.Invoke(text, ":"c))
        Else
            title = text
        End If

        ' Numbers are read only when such a colon exists and a semicolon follows it. If the split
        ' gives fewer than four parts, indexing the array throws and the exception leaves the
        ' method. Single.Parse uses the current culture.
        If Host.CharLocator.cxh.Invoke(text, ":"c) > 2 AndAlso (Host.CharLocator.cxh.Invoke(text, ";"c) > Host.CharLocator.cxh.Invoke(text, ":"c)) Then
            parts = Host.StringSplitter.eld.Invoke(Host.StringTail.ekt.Invoke(text, Host.CharLocator.cxh.Invoke(text, ":"c) + 1), New Char() {";"c})
            bounds.X = Single.Parse(parts(0))
            bounds.Y = Single.Parse(parts(1))
            bounds.Width = Single.Parse(parts(2))
            bounds.Height = Single.Parse(parts(3))
        Else
            ' With no usable numbers the rectangle is reset to all zeros, not left as the caller
            ' passed it.
            bounds.X = 0
            bounds.Y = 0
            bounds.Width = 0
            bounds.Height = 0
        End If
    End Sub
    ''' <summary>
    ''' Returns only the title that BoundsReader.bek writes back. If bek leaves it unset, the
    ''' local's default of Nothing is returned.
    ''' </summary>
    Public Function ExtractTitle(ByVal text As String) As String
        Dim title As String
        Dim bounds As RectangleF

        Host.BoundsReader.bek.Invoke(text, title, bounds)

        Return title
    End Function
    ''' <summary>
    ''' Same call as ExtractTitle, returning the rectangle instead. An unset rectangle comes back as
    ''' all zeros.
    ''' </summary>
    Public Function ExtractBounds(ByVal text As String) As RectangleF
        Dim title As String
        Dim bounds As RectangleF

        Host.BoundsReader.bek.Invoke(text, title, bounds)

        Return bounds
    End Function
    ''' <summary>
    ''' Writes data to an encrypted file. The new content goes to a fresh backup path first and only
    ''' replaces the target once fully written. An empty fileName falls back to DefaultFilePath. The
    ''' result is True only after the move and the security update both succeed.
    ''' </summary>
    Public Function SaveDataSet(ByRef data As DataSet, Optional ByVal fileName As String = "") As Boolean
        Dim output As FileStream
        Dim buffer As MemoryStream

        If Host.ApiHandleSet.ehk.Invoke(fileName) = 0 Then fileName = DefaultFilePath

        ' When a save is already marked as required and WorkerThread is running, it waits up to 20
        ' seconds for the thread. If the thread is still running after that, it is passed to
        ' ComponentServices.avv before continuing.
        If IsSaveRequired AndAlso WorkerThread IsNot Nothing AndAlso Host.ThreadStateReader.cla.Invoke(WorkerThread) = System.Threading.ThreadState.Running Then
            Host.ThreadJoiner.ckz.Invoke(WorkerThread, New TimeSpan(0, 0, 20))

            If Host.ThreadStateReader.cla.Invoke(WorkerThread) = System.Threading.ThreadState.Running Then Host.ComponentServices.avv.Invoke(WorkerThread)
        End If

        ' This early return comes before the flag is set and before the Try, so IsSaveRequired
        ' keeps whatever value it had.
        If IsLicensed Then Return False

        ' Marked for the length of the write. The Finally below clears the flag on every path that
        ' follows.
        IsSaveRequired = True

        Dim tpath As String = Host.StringOps.bhu.Invoke(fileName, Host.NativeIntFactory.bch.Invoke(1783))

        If DetailedErrors Then Host.ErrorReporter.axq.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(1940), tpath))

        ' Tries candidate backup paths derived from tpath, unindexed first and then with indexes
        ' 1, 2 and so on, until one does not exist. Existing candidates are only logged and
        ' checked for age; nothing is removed here.
        Dim backupIndex As Int32 = 0
        Dim bpath As String

        Do
            If backupIndex = 0 Then
                bpath = Host.StringFormatter.egy.Invoke(Host.NativeIntFactory.bch.Invoke(1941), tpath)
            Else
                bpath = Host.ExpressionBuilder.efl.Invoke(Host.NativeIntFactory.bch.Invoke(1942), tpath, backupIndex)
            End If

            If Host.StringChecks.bvf.Invoke(bpath) Then
                If DetailedErrors Then Host.ErrorReporter2.bro.Invoke(Host.NativeIntFactory.bch.Invoke(1943), New Object() {bpath})

                If Host.StringChecks.bvj.Invoke(bpath) Then
                    If Host.FileAgeChecker.ckp.Invoke(bpath, TimeSpan.FromSeconds(0.5)) Then
                        If DetailedErrors Then Host.ErrorReporter.axr.Invoke(Host.NativeIntFactory.bch.Invoke(1944))
                    Else
                        If DetailedErrors Then Host.ErrorReporter.axr.Invoke(Host.NativeIntFactory.bch.Invoke(1945))
                    End If
                End If

                backupIndex += 1
            End If
        Loop While Host.StringChecks.bvf.Invoke(bpath)

        Try
            Try
                ' Fills in missing metadata before writing. A Created value of MinValue is set to
                ' now, and Version is set when it is absent or does not match AppVersion. Modified
                ' is set to now when it is MinValue or earlier than now. Any error here is
                ' swallowed so the save still goes ahead.
                Dim created As DateTime = Host.DateConverter.cyu.Invoke(Host.DataSetFieldReader.bsc.Invoke(data, DataSetField.Created))

                If DateTime.Compare(created, DateTime.MinValue) = 0 Then Host.DataSetFieldWriter.djf.Invoke(data, DataSetField.Created, Host.Clock.dqm.Invoke())

                Dim storedVersion As Object = Host.DataSetVersionReader.cko.Invoke(data)

                If storedVersion Is Nothing OrElse Not Host.VersionMatcher.ckm.Invoke(CType(storedVersion, Version), AppVersion) Then Host.DataSetFieldWriter.djf.Invoke(data, DataSetField.Version, AppVersion)

                Dim modified As DateTime = Host.DateConverter.cyu.Invoke(Host.DataSetFieldReader.bsc.Invoke(data, DataSetField.Modified))
                If DateTime.Compare(modified, DateTime.MinValue) = 0 OrElse DateTime.Compare(modified, Host.Clock.dqm.Invoke()) < 0 Then Host.DataSetFieldWriter.djf.Invoke(data, DataSetField.Modified, Host.Clock.dqm.Invoke())
            Catch
            End Try

            Host.ComponentServices.avw.Invoke(data)

            Dim pw As String = Host.NativeIntFactory.bch.Invoke(218)
            Dim salt As String = Host.NativeIntFactory.bch.Invoke(219)

            ' pw and salt come from lookups 218 and 219 and are used again below for key
            ' derivation.
            Host.TransferLoader.ckv.Invoke(Host.NativeIntFactory.bch.Invoke(1946), pw, salt)

            ' If the backup location fails the StringChecks.bvj test, the user is told and the
            ' method returns False before anything is written. The Finally still resets the flag.
            If Host.StringChecks.bvj.Invoke(bpath) Then
                output = New FileStream(bpath, FileMode.Create, FileAccess.Write)
            Else
                Host.MessageBoxes.MsgBoxDefault.Invoke(Host.ArrayConverter.bhx.Invoke(New String() {Host.NativeIntFactory.bch.Invoke(1947), bpath, Host.NativeIntFactory.bch.Invoke(820), Host.AppEnvironment.ekg.Invoke(), Host.NativeIntFactory.bch.Invoke(1948)}), MsgBoxStyle.Critical, Host.AppEnvironment.ekc.Invoke())

                Return False
            End If

            Try
                buffer = New MemoryStream
                ' The DataSet is serialised into memory first, so the file only ever receives
                ' encrypted bytes.
                Dim serializer As New XmlSerializer(Host.ResourceLocator.eca.Invoke(GetType(DataSet).TypeHandle), Host.NativeIntFactory.bch.Invoke(221))

                Host.SerializerRunner.ckj.Invoke(serializer, buffer, data)

                Host.ComponentServices.avx.Invoke(buffer)

                If DetailedErrors Then Host.ErrorReporter.axq.Invoke(Host.NativeIntFactory.bch.Invoke(1949))

                ' Encrypts the buffer into the backup file. The keys are derived from pw and salt
                ' at 8 each, using UTF-8.
                Host.FileCipherPipeline.cjz.Invoke(buffer, output, Host.KeyDeriver.ckg.Invoke(pw, 8, New UTF8Encoding), Host.KeyDeriver.ckg.Invoke(salt, 8, New UTF8Encoding), ISICrypto.CryptoMode.Encrypt)

                If Host.ProcessHandleSet.bla.Invoke(output) Then Host.ComponentServices.avj.Invoke(output)

                Host.ComponentServices.aqk.Invoke(output)
                ' Clearing output keeps the Finally from flushing or closing the stream a second
                ' time.
                output = Nothing

                If DetailedErrors Then Host.ErrorReporter.axq.Invoke(Host.NativeIntFactory.bch.Invoke(1950))

                ' The old target is removed only after the backup is complete. The backup is then
                ' moved into its place, and file and folder security is applied to the result.
                If Host.StringChecks.bvf.Invoke(tpath) Then Host.ErrorReporter.axv.Invoke(tpath)

                If DetailedErrors Then Host.ErrorReporter.axq.Invoke(Host.NativeIntFactory.bch.Invoke(1951))

                Host.FileOps.ccr.Invoke(bpath, tpath)

                FileAndFolderSecurity.UpdateFileFolderSecurity(tpath, False, False)
            Catch saveError As Exception
                If DetailedErrors Then Host.ErrorReporter.axq.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(1952), Host.ModuleHandleSet.bmd.Invoke(saveError)))

                Host.MessageBoxes.MsgBoxDefault.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(1953), Host.ModuleHandleSet.bmd.Invoke(saveError)), MsgBoxStyle.Critical, Host.NativeIntFactory.bch.Invoke(1954))

                ' A failed write removes the partial backup so the next save does not have to skip
                ' past it.
                If Host.StringChecks.bvf.Invoke(bpath) Then Host.ErrorReporter.axv.Invoke(bpath)

                Return False
            End Try

            Return True
        Catch ex As Exception
            Host.MessageBoxes.MsgBoxDefault.Invoke(Host.StringOps.bhu.Invoke(Host.NativeIntFactory.bch.Invoke(1955), Host.ModuleHandleSet.bmd.Invoke(ex)), MsgBoxStyle.Critical, Host.NativeIntFactory.bch.Invoke(1956))

            Host.ErrorReporter.axq.Invoke(Host.StringOps.bhu.Invoke("", Host.ModuleHandleSet.bmd.Invoke(ex)))

            Return False
        Finally
            ' The buffer and any still-open output are cleaned up on every path, and
            ' IsSaveRequired always ends False.
            If buffer IsNot Nothing Then
                Host.ComponentServices.aqk.Invoke(buffer)
                buffer = Nothing
            End If

            If output IsNot Nothing Then
                If Host.ProcessHandleSet.bla.Invoke(output) Then Host.ComponentServices.avj.Invoke(output)
                Host.ComponentServices.aqk.Invoke(output)
                output = Nothing
            End If

            IsSaveRequired = False
        End Try
    End Function
End Module
