Imports ZenleNor.Application
Imports ZenleNor.Theming

''' <summary>
''' Tests the SDK's theme registry through a TestWindow and a bare DRAVOLIOApplication: switching
''' themes, the CurrentChanged and ThemeRegistered events, top bar repaints, and how cards resolve
''' their theme through nesting and overrides. Tests that move away from PremiumOffice switch back
''' to it in a Finally block, so later tests start from the same current theme. The registration
''' test shows that ids are trimmed and matched without regard to case, and that failed calls
''' neither change the current theme nor raise events. The validator tests check that the built-in
''' themes pass and that one bad composition reports all of its problems in a single exception.
''' </summary>
Public Class ThemeTests
    Private Const PremiumOffice As String = "premium-office-dravolio-signature"
    Private Const GreenOcean As String = "green-ocean-dravolio-signature"
    Private Const DarkBlueNightSky As String = "dark-blue-night-sky-dravolio-signature"

    ''' <summary>A program's own theme, built from the SDK's foundation and family factories.</summary>
    Private NotInheritable Class ProgramTheme
        Inherits DRAVOLIOAppThemeBase
        Friend Sub New()
            ' ThemeAssembly.Build runs once, and its result goes to the private constructor, so
            ' the base call can take both Foundation and Families from that same result.
            Me.New(ThemeAssembly.Build(New GreenOceanFoundationFactory(), New RenleVelThemeFamiliesFactory()))
        End Sub
        Private Sub New(parts As ThemeAssembly)
            ' The spaces around the id are deliberate. The registration test finds this theme by
            ' the bare id, by the upper-case id and by this padded form.
            MyBase.New(" shelltests-program-theme ", "Shell tests theme", 1, parts.Foundation, parts.Families)
        End Sub
    End Class

    <Fact>
    Public Sub SwitchingThemeRaisesCurrentChangedAndRepaintsTheWindow()
        Using w As New TestWindow()
            ' Sets a known theme first, so the colour captured below is PremiumOffice's top bar
            ' colour.
            w.Window.Theme.Use(PremiumOffice)
            ' The pixel at (300, 24) is read only after the standard top bar is attached, so it
            ' samples the bar.
            w.Window.Shell.AttachStandardTopBar()
            Dim before As Color
            Using bmp = w.Capture()
                before = bmp.GetPixel(300, 24)
            End Using
            Dim changes As New List(Of String)
            ' The lambda is kept in a variable so that RemoveHandler can detach the same delegate.
            Dim onChanged As Action(Of IMASAppTheme) = Sub(t) changes.Add(t.Id)
            AddHandler w.App.Theme.CurrentChanged, onChanged
            Try
                Dim ids = w.Window.Theme.GetAll().Select(Function(t) t.Id).ToList()
                ' Only the first three ids are compared, so other registered themes after them do
                ' not fail the test.
                Assert.Equal({PremiumOffice, GreenOcean, DarkBlueNightSky}, ids.Take(3))

                w.Window.Theme.Use(GreenOcean)
                ' One switch must raise exactly one CurrentChanged, carrying the new id.
                Assert.Equal({GreenOcean}, changes)
                Assert.Equal(GreenOcean, w.App.Theme.CurrentId)
                Assert.Same(w.App.Theme.GetById(GreenOcean), w.Window.Theme.Current)
                Using bmp = w.Capture()
                    ' A different bar pixel shows that the switch repainted the window.
                    Assert.NotEqual(before.ToArgb(), bmp.GetPixel(300, 24).ToArgb())
                End Using
            Finally
                RemoveHandler w.App.Theme.CurrentChanged, onChanged
                w.Window.Theme.Use(PremiumOffice)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CardWithAutoThemeOffFollowsTheThemeSwitch()
        Using w As New TestWindow()
            w.Window.Theme.Use(PremiumOffice)
            Using card As New ZenleNor.Controls.DRAVOLIOCard() With {.AutoTheme = False, .Bounds = New Rectangle(20, 80, 200, 120)}
                w.Form.Controls.Add(card)
                TestWindow.Pump()
                Try
                    Assert.Same(w.App.Theme.GetById(PremiumOffice), card.ResolvedTheme)
                    w.Window.Theme.Use(GreenOcean)
                    Assert.Same(w.App.Theme.GetById(GreenOcean), card.ResolvedTheme)
                Finally
                    w.Window.Theme.Use(PremiumOffice)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CardInAPlainPanelTakesTheThemeOfTheCardAroundIt()
        Using w As New TestWindow()
            w.Window.Theme.Use(PremiumOffice)
            ' The window stays on PremiumOffice while the outer card overrides it with GreenOcean.
            ' The inner card sits inside a plain Panel and still resolves GreenOcean from the card
            ' around it.
            Using outer As New ZenleNor.Controls.DRAVOLIOCard() With {.ThemeOverride = w.App.Theme.GetById(GreenOcean), .Bounds = New Rectangle(20, 80, 300, 200)},
                  inner As New ZenleNor.Controls.DRAVOLIOCard() With {.Bounds = New Rectangle(10, 10, 120, 80)},
                  plain As New Panel() With {.Bounds = New Rectangle(10, 10, 200, 150)}
                plain.Controls.Add(inner)
                outer.Controls.Add(plain)
                w.Form.Controls.Add(outer)
                TestWindow.Pump()
                Assert.Same(w.App.Theme.GetById(GreenOcean), inner.ResolvedTheme)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RegisteredThemesCanBeUsedAndBadIdsChangeNothing()
        ' Uses a bare application with no window, which is disposed in Finally.
        Dim app = DRAVOLIOApplication.Create()
        Dim registered As New List(Of IMASAppTheme)
        Dim changes As Integer = 0
        Dim onRegistered As Action(Of IMASAppTheme) = Sub(t) registered.Add(t)
        Dim onChanged As Action(Of IMASAppTheme) = Sub(t) changes += 1
        app.Theme.Use(PremiumOffice)
        AddHandler app.Theme.ThemeRegistered, onRegistered
        AddHandler app.Theme.CurrentChanged, onChanged
        Try
            Dim theme As New ProgramTheme()
            app.Theme.Register(theme)
            Assert.Equal({theme}, registered)
            Assert.Same(theme, app.Theme.GetById("SHELLTESTS-PROGRAM-THEME"))

            Assert.Throws(Of InvalidOperationException)(Sub() app.Theme.Register(New ProgramTheme()))
            Assert.Throws(Of ArgumentNullException)(Sub() app.Theme.Register(Nothing))
            Assert.False(app.Theme.TryUse("no-such-theme"))
            Assert.Throws(Of ArgumentException)(Sub() app.Theme.Use("  "))
            Assert.Throws(Of InvalidOperationException)(Sub() app.Theme.Use("no-such-theme"))
            Assert.Null(app.Theme.GetById(""))
            Assert.Equal(1, registered.Count)
            Assert.Equal(0, changes)
            Assert.Equal(PremiumOffice, app.Theme.CurrentId)

            Assert.True(app.Theme.TryUse(" shelltests-program-theme "))
            Assert.Same(theme, app.Theme.Current)
            Assert.True(app.Theme.TryUse("shelltests-program-theme"))
            Assert.Equal(1, changes)
        Finally
            RemoveHandler app.Theme.ThemeRegistered, onRegistered
            RemoveHandler app.Theme.CurrentChanged, onChanged
            app.Theme.Use(PremiumOffice)
            app.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub BuiltInThemesConstructAndPassTheValidator()
        Dim themes As DRAVOLIOAppThemeBase() = {New DRAVOLIOPremiumOfficeApp(), New DRAVOLIOGreenOceanApp(), New DRAVOLIODarkBlueNightSkyApp()}

        Assert.Equal({PremiumOffice, GreenOcean, DarkBlueNightSky}, themes.Select(Function(t) t.Id))
        For Each theme In themes
            ' The theme object is passed as both the foundation and the families argument.
            ThemeValidator.ValidateComposition(theme.Id, theme.DisplayName, theme.Version, theme, theme)
        Next
    End Sub

    <Fact>
    Public Sub ValidatorReportsEveryIdentityProblemAtOnce()
        Dim ex = Assert.Throws(Of InvalidOperationException)(
            Sub() ThemeValidator.ValidateComposition(" ", Nothing, 0, Nothing, Nothing))

        Assert.StartsWith("Theme composition validation failed.", ex.Message)
        ' Five bad arguments give six lines: the heading plus one line for each problem.
        Assert.Equal(6, ex.Message.Split({Environment.NewLine}, StringSplitOptions.None).Length)
    End Sub
End Class
