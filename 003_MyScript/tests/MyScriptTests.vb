Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports GTA.StandIn
Imports Xunit

''' <summary>003's MyScript as the host creates it, on 001's phone.</summary>
Public Class MyScriptTests
    Private ReadOnly Script As Global.MyScript.MyScript

    Public Sub New()
        Host.Reset()
        Runner.Load(GetType(Global.MyScript.MyScript).Assembly.Location)
        ' Reset first empties the script list, so Single finds just the script Load created.
        Script = Host.Scripts.OfType(Of Global.MyScript.MyScript)().Single()
    End Sub

    <Fact>
    Public Sub F1OpensThePhoneWithTheMenuAndAClickShowsHeyy()
        Host.KeyDown(Keys.F1)
        Assert.Equal({"MyMod", "Menu1", "Menu2", "Menu3"}, DrawnNow())
        ' Nothing goes through Game.DisplayText, which Host records in Host.Texts, until the
        ' click.
        Assert.Empty(Host.Texts)

        Ticks(1, Click:=1)
        Assert.Equal({"Heyy"}, Host.Texts)
    End Sub

    <Fact>
    Public Sub F12DestroysThePhone()
        Host.KeyDown(Keys.F1)
        Host.KeyDown(Keys.F12)
        Assert.Single(Host.CallsOf("DESTROY_MOBILE_PHONE"))
        Assert.Empty(DrawnNow())
        ' After F12 nothing is drawn and no render id is asked for.
        Assert.Empty(Host.CallsOf("GET_MOBILE_PHONE_RENDER_ID"))
    End Sub

    <Fact>
    Public Sub TheMediaShowsLoadingMovieWhenThePhoneLoadsAMovie()
        ' Mobile is non-public, so reflection reads it; its Media is the script's own MyMedia,
        ' which also shows Loading Movie as text.
        Dim Phone = CType(GetType(Global.MyScript.MyScript).GetProperty("Mobile", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Script), MobilePhone)
        Assert.IsType(Of Global.MyScript.MyScript.MyMedia)(Phone.Media)
        Phone.Media.loadMovie(0)
        Assert.Equal({"Loading Movie"}, Host.Texts)
        Assert.Equal("intro", Host.CallsOf("SET_CURRENT_MOVIE").Single().Arguments(0))
    End Sub
End Class
