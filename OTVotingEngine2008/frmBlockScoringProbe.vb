Imports System.Windows.Forms
Imports AlbeTix

''' <summary>Shows the NN Score block's probe of one bar: the signal, the score and each input.</summary>
Public Class frmBlockScoringProbe
    Inherits System.Windows.Forms.Form

    Friend lstInputs As New ListBox
    Friend lblHeader As New Label

    ''' <summary>
    ''' The header is built from sHeader, nProbe, fPrediction, nActualScore and fActualValue. The
    ''' list is built from oProbe.
    ''' </summary>
    Public Sub New(ByVal nSignal As enuSignals, ByVal nProbe As Integer, ByVal colInputs As Collection, ByVal sHeader As String, ByVal nTargetType As OTNeuralNetworkSolver2008.CNeuralNetwork.enuTargetType, ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByVal oProbe As CAIProbe, ByVal fPrediction As Single, ByVal fActualValue As Single, ByVal nActualScore As Integer)
        Dim i As Integer
        Me.Text = TL("NN Score probe")
        lblHeader.Dock = DockStyle.Top
        lblHeader.Height = 60
        ' The header has three lines: sHeader, then score with prediction, then actual score with
        ' actual value. "0.###" keeps at most three decimals, so 0.12345 shows as 0.123 and 2
        ' shows as 2.
        lblHeader.Text = sHeader & vbCrLf & TL("Score") & ": " & nProbe & "   " & TL("Prediction") & ": " & fPrediction.ToString("0.###") & vbCrLf & _
            TL("Actual score") & ": " & nActualScore & "   " & TL("Actual value") & ": " & fActualValue.ToString("0.###")
        lstInputs.Dock = DockStyle.Fill
        If oProbe IsNot Nothing Then
            ' One line per gene result, numbered from 1. The line shows True or False from
            ' BoolOperator. Nothing is listed when oProbe is Nothing.
            For i = 0 To oProbe.GeneResults.Count - 1
                lstInputs.Items.Add(TL("Input") & " " & (i + 1) & ": " & If(oProbe.GeneResults(i).BoolOperator, TL("True"), TL("False")))
            Next
        End If
        ' The Fill list is added before the Top header, so the header is laid out first and the
        ' list fills the space below its 60 pixels.
        Me.Controls.Add(lstInputs)
        Me.Controls.Add(lblHeader)
        Me.ClientSize = New Drawing.Size(320, 300)
    End Sub

End Class
