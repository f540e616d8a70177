Option Strict On
Option Explicit On


Partial Public Class PFDPalettePanel
    Inherits AspenTech.Visualisation.CommonShell.ScreenContentControl
    
    '''<summary>
    '''FloatPipe0 control.
    '''</summary>
    Friend WithEvents FloatPipe0 As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatFlareTip control.
    '''</summary>
    Friend WithEvents FloatFlareTip As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatReliefValve control.
    '''</summary>
    Friend WithEvents FloatReliefValve As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatConnector control.
    '''</summary>
    Friend WithEvents FloatConnector As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatControlValve control.
    '''</summary>
    Friend WithEvents FloatControlValve As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatTee control.
    '''</summary>
    Friend WithEvents FloatTee As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatVerticalSeparator control.
    '''</summary>
    Friend WithEvents FloatVerticalSeparator As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatOrificePlate control.
    '''</summary>
    Friend WithEvents FloatOrificePlate As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatHorizontalSeparator control.
    '''</summary>
    Friend WithEvents FloatHorizontalSeparator As System.Windows.Controls.Button
    
    '''<summary>
    '''FloatFlowBleed control.
    '''</summary>
    Friend WithEvents FloatFlowBleed As System.Windows.Controls.Button
    
End Class
