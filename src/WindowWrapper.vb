''' <summary>
''' Wraps a raw window handle as an IWin32Window; the Handle property returns the constructor's
''' handle unchanged and unvalidated.
''' </summary>
Public Class WindowWrapper
  Implements IWin32Window

  Private _IWin32Window_Handle As System.IntPtr

  Public Sub New(ByVal hWnd As System.IntPtr)
    _IWin32Window_Handle = hWnd
  End Sub

  Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
    Get
      Return _IWin32Window_Handle
    End Get
  End Property

End Class
