Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("IxvoNix.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property AlertGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AlertGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arcMenu() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arcMenu", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cycle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cycle", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EightGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EightGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property EightGraphWithAlert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EightGraphWithAlert", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ellipse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ellipse", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fibarc() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fibarc", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property fibext() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fibext", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FibGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FibGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FibGraph1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FibGraph1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gannfan() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gannfan", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LineGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LineGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property parallel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("parallel", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property pitchfork() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pitchfork", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RaffRegression() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RaffRegression", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RayGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RayGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property rectangle() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rectangle", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SegGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SegGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SignalLongGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalLongGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SignalReinforcingLongGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalReinforcingLongGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SignalReinforcingShortGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalReinforcingShortGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SignalShortGraph() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalShortGraph", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SupResWithAlert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SupResWithAlert", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tirone() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Tirone", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Vline() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Vline", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
