Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Crownwood.Magic.Collections
Imports Crownwood.Magic.Menus
Imports WeldeVik.Espresso
Imports Xheo.Licensing
Imports Xunit

' Windows Forms under Mono runs one window thread: the test classes take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainWindowTests

    Private Const Inner As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private Shared Function Member(ByVal f As EspressoForm, ByVal name As String) As Object
        Dim p As PropertyInfo = GetType(EspressoForm).GetProperty(name, Inner)
        If p IsNot Nothing Then Return p.GetValue(f)
        Return GetType(EspressoForm).GetField(name, Inner).GetValue(f)
    End Function

    ''' <summary>Closes any dialog or error form the window raises (so no test can hang) and records it.</summary>
    Private Shared Function Watch(ByVal seen As List(Of String)) As Timer
        Dim t As New Timer With {.Interval = 200}
        Dim before As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        AddHandler t.Tick, Sub()
                               For Each d As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) Not TypeOf x Is EspressoForm AndAlso Not TypeOf x Is SplashScreen AndAlso Not before.Contains(x)).ToList()
                                   seen.Add(d.GetType().Name & ":" & d.Text) : d.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function OpenWindow() As EspressoForm
        ExtendedLicenseProvider.SupplyLicense(New ExtendedLicense())
        Try
            Return New EspressoForm(New SplashScreen())
        Finally
            ExtendedLicenseProvider.SupplyLicense(Nothing)
        End Try
    End Function

    Private Shared Sub Collect(ByVal mc As MenuCommandCollection, ByVal all As List(Of MenuCommand))
        For Each c As MenuCommand In mc
            all.Add(c)
            Collect(c.MenuCommands, all)
        Next
    End Sub

    <Fact>
    Public Sub WindowOpensBehindTheLicenceWithMenuBarAndThreePagesAndCloses()
        Dim seen As New List(Of String)
        Using t As Timer = Watch(seen), f As EspressoForm = OpenWindow()
            f.Show()
            Application.DoEvents()
            Dim tabs As Crownwood.Magic.Controls.TabControl = CType(Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl)
            Assert.Equal(3, tabs.TabPages.Count)
            Dim bar As MenuControl = CType(Member(f, "MnuMain"), MenuControl)
            Assert.True(bar.Visible, "bar")
            Assert.NotEmpty(bar.MenuCommands)
            CType(Member(f, "CboDesignTemplate"), ComboBox).Items.Add("[t]")
            For Each name As String In New String() {"CcDesign", "LbStaticFields", "LvShapes", "GrdDataEdit", "BtnDataView", "GrdAllCardHolders", "TxtFindCardHolder", "BtnPrint", "CcPrint"}
                Dim c As Control = CType(Member(f, name), Control)
                Dim page As Control = c
                While Not TypeOf page Is TabPage
                    page = page.Parent
                End While
                tabs.SelectedTab = CType(page, Crownwood.Magic.Controls.TabPage)
                Application.DoEvents()
                Assert.True(c.Visible, name)
            Next
            f.Close()
            Application.DoEvents()
            Assert.True(f.IsDisposed, "closed")
        End Using
        Assert.Empty(seen)
    End Sub

    <Fact>
    Public Sub StartWithoutLicenceIsRefused()
        ExtendedLicenseProvider.SupplyLicense(Nothing)
        Assert.Throws(Of LicenseException)(Function() New EspressoForm(New SplashScreen()))
    End Sub

End Class
