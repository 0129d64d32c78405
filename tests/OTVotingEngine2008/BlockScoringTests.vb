Imports System.Windows.Forms
Imports Xunit
Imports OTVotingEngine2008

''' <summary>The NN Score block stays behind its licence (the ARM2 flags, all off here).</summary>
Public Class BlockScoringTests

    ''' <summary>
    ''' EditSettingsEx on CBlockScoring must come back False, and the only message box it raises
    ''' must carry the title Not Authorized.
    ''' </summary>
    <Fact>
    Public Sub NNScoreSettingsAnswerTheLicenceRefusal()
        Dim asShown As New List(Of String)
        ' A CSecurity is created only if goSecurity is still Nothing, so an instance left by
        ' another test stays in place.
        If modMain.goSecurity Is Nothing Then modMain.goSecurity = New CSecurity
        ' The timer ticks on this thread while the modal box is up. Each tick records and closes
        ' every form whose type is named MessageBoxForm, which lets EditSettingsEx return.
        Using oTimer As New Timer With {.Interval = 200}
            AddHandler oTimer.Tick, Sub()
                                        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            If oForm.GetType().Name = "MessageBoxForm" Then asShown.Add(oForm.Text) : oForm.Close()
                                        Next
                                    End Sub
            oTimer.Start()
            Assert.False(New CBlockScoring().EditSettingsEx("Test", "", Nothing))
        End Using
        Assert.Equal({"Not Authorized"}, asShown.ToArray())
    End Sub

End Class
