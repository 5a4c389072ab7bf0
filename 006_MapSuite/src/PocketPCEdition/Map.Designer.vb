Namespace PocketPCEdition
Partial Public Class Map
    Inherits System.Windows.Forms.UserControl

    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Not (mDisposed) Then
            Try
                If (Disposing) Then
                    If mMapEngine IsNot Nothing Then mMapEngine.Dispose()
                    If mTrackCircle.AreaSymbol IsNot Nothing Then mTrackCircle.AreaSymbol.Dispose()
                    If mTrackEllipse.AreaSymbol IsNot Nothing Then mTrackEllipse.AreaSymbol.Dispose()
                    If mTrackRectangle.AreaSymbol IsNot Nothing Then mTrackRectangle.AreaSymbol.Dispose()
                    If mTrackLine.LineSymbol IsNot Nothing Then mTrackLine.LineSymbol.Dispose()
                    If mTrackPolygon.AreaSymbol IsNot Nothing Then mTrackPolygon.AreaSymbol.Dispose()
                    If mTrackZoomInAreaSymbol IsNot Nothing Then mTrackZoomInAreaSymbol.Dispose()
                    If mVirginBitmap IsNot Nothing Then mVirginBitmap.Dispose()
                    If mTrackShapeBitmap IsNot Nothing Then mTrackShapeBitmap.Dispose()
                    If mTooltipTimer IsNot Nothing Then mTooltipTimer.Dispose()
                    If mRemoveTooltipTimer IsNot Nothing Then mRemoveTooltipTimer.Dispose()
                    If mMouseWheelTimer IsNot Nothing Then mMouseWheelTimer.Dispose()
                    If mPanTool.Icon IsNot Nothing Then mPanTool.Icon.Dispose()
                End If
                mDisposed = True
            Finally
                MyBase.Dispose(Disposing)
            End Try
        End If
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Map
        '
        Me.AutoScaleMode = Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = Drawing.Color.White
        Me.Name = "Map"
        Me.Size = New Drawing.Size(240, 225)
        Me.ResumeLayout(False)
    End Sub

End Class

End Namespace
