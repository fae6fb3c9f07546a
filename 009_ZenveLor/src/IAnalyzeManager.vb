' Registers and unregisters INSAnalyzeNotify sinks, and is disposable.
Option Explicit On
Imports System.Runtime.InteropServices

<Guid("74B0B8E3-9B50-48F2-A9DD-06B88E0ADEF5")> Public Interface IAnalyzeManager
  Inherits IDisposable

  Sub Notify(ByVal oNotify As INSAnalyzeNotify)

  Sub UnNotify(ByVal oNotify As INSAnalyzeNotify)
End Interface
