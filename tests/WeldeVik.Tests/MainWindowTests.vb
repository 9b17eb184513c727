Imports Crownwood.Magic.Collections
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Crownwood.Magic.Menus
Imports WeldeVik.Espresso
Imports Xheo.Licensing
Imports Xunit

Public Class MainWindowTests

    Private Const Inner As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private Shared Function Member(ByVal f As EspressoForm, ByVal name As String) As Object
        Dim p As PropertyInfo = GetType(EspressoForm).GetProperty(name, Inner)
        If p IsNot Nothing Then Return p.GetValue(f)
        Return GetType(EspressoForm).GetField(name, Inner).GetValue(f)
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
    Public Sub WindowOpensBehindTheLicenceWithMenuBarAndThreePages()
        Using f As EspressoForm = OpenWindow()
            f.Show()
            Application.DoEvents()
            Dim tabs As Crownwood.Magic.Controls.TabControl = CType(Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl)
            Assert.Equal(3, tabs.TabPages.Count)
            Assert.Same(Member(f, "PgPrint"), tabs.TabPages(2))
            Dim bar As MenuControl = CType(Member(f, "MnuMain"), MenuControl)
            Assert.True(bar.Visible)
            Assert.NotEmpty(bar.MenuCommands)
            For Each name As String In New String() {"CcDesign", "LbStaticFields", "LvShapes", "GrdDataEdit", "CboDataEntryTemplate", "GrdAllCardHolders", "TxtFindCardHolder", "BtnPrint", "CcPrint"}
                Dim c As Control = CType(Member(f, name), Control)
                Dim page As Control = c
                While Not TypeOf page Is TabPage
                    page = page.Parent
                End While
                tabs.SelectedTab = CType(page, Crownwood.Magic.Controls.TabPage)
                Application.DoEvents()
                Assert.True(c.Visible, name)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MenuCommandsReachTheDispatcher()
        Using f As EspressoForm = OpenWindow()
            Dim all As New List(Of MenuCommand)
            Collect(CType(Member(f, "MnuMain"), MenuControl).MenuCommands, all)
            Dim click As FieldInfo = GetType(MenuCommand).GetField("Click", Inner)
            Dim wired = all.Where(Function(c) click.GetValue(c) IsNot Nothing).ToList()
            Assert.NotEmpty(wired)
            Assert.All(wired, Sub(c) Assert.Equal("OnMenuCommandClick", CType(click.GetValue(c), [Delegate]).Method.Name))
        End Using
    End Sub

    <Fact>
    Public Sub DataViewButtonTogglesDesignMode()
        Using f As EspressoForm = OpenWindow()
            f.Show()
            Dim tabs As Crownwood.Magic.Controls.TabControl = CType(Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl)
            tabs.SelectedTab = CType(Member(f, "PgData"), Crownwood.Magic.Controls.TabPage)
            Application.DoEvents()
            Dim before As Boolean = CBool(Member(f, "IsDesignMode"))
            CType(Member(f, "BtnDataView"), Button).PerformClick()
            Assert.NotEqual(before, CBool(Member(f, "IsDesignMode")))
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutLicenceIsRefused()
        ExtendedLicenseProvider.SupplyLicense(Nothing)
        Assert.Throws(Of LicenseException)(Function() New EspressoForm(New SplashScreen()))
    End Sub

End Class
