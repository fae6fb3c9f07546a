Namespace Global.Editor

    ''' <summary>
    ''' The editor's description of a script language function (VTLanguage110, and the SDK_ wrappers
    ''' that the IDE writes for compiled scripts): its short name (AVG for Average), the plottable
    ''' class it stands for ("Namespace.Class", which the formula builder creates for the default
    ''' parameters), its category, the default parameters and the price data it takes ("H,L,C"),
    ''' which of a study's lines it gives, and the kinds of script that may not use it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class CProperty
        Inherits Attribute

        ''' <summary>
        ''' Which side of a study the function gives: both (a study with one line), the long side,
        ''' the short side or neither (such as the middle of a band). The files name each member in
        ''' several spellings; every spelling stands here with the value its words say.
        ''' </summary>
        Public Enum enuLongsShorts
            Both = 0
            eBoth = Both
            enuBoth = Both
            SHOW_BOTH = Both
            nBothOK = Both
            [Default] = Both
            Show = Both
            Item_TECHNICAL_FORMULA = Both
            [Long] = 1
            Longs = [Long]
            eLong = [Long]
            eLongs = [Long]
            enuLong = [Long]
            enuLongs = [Long]
            LongsOnly = [Long]
            SHOW_LONG = [Long]
            nLongOK = [Long]
            nlLongChart = [Long]
            eLong0 = [Long]
            eLong1 = [Long]
            [Short] = 2
            Shorts = [Short]
            eShort = [Short]
            eShorts = [Short]
            enuShort = [Short]
            enuShorts = [Short]
            ShortsOnly = [Short]
            ShortOnly = [Short]
            SHOW_SHORT = [Short]
            nlShortChart = [Short]
            eShort2 = [Short]
            None = 3
            Neither = None
            nlNone = None
            NoLongOrShorts = None
            NoLongsNoShorts = None
            Hide = None
            eStock = None
        End Enum

        Private ReadOnly msShortName As String
        Private ReadOnly msClassName As String
        Private ReadOnly msCategory As String
        Private ReadOnly msParams As String
        Private ReadOnly msDescription As String
        Private ReadOnly msData As String
        Private ReadOnly menuLongOrShort As enuLongsShorts
        Private ReadOnly msTag As String
        Private ReadOnly menuExcludedUserTypes As Enums.ExcludedUserType

        Public Sub New(ByVal sShortName As String, Optional ByVal sClassName As String = "", Optional ByVal sCategory As String = "", Optional ByVal sParams As String = "", Optional ByVal sDescription As String = "", Optional ByVal sData As String = "", Optional ByVal enuLongOrShort As enuLongsShorts = enuLongsShorts.Both, Optional ByVal sTag As String = "", Optional ByVal enuExcludedUserTypes As Enums.ExcludedUserType = Enums.ExcludedUserType.None)
            msShortName = sShortName
            msClassName = sClassName
            msCategory = sCategory
            msParams = sParams
            msDescription = sDescription
            msData = sData
            menuLongOrShort = enuLongOrShort
            msTag = sTag
            menuExcludedUserTypes = enuExcludedUserTypes
        End Sub

        Public ReadOnly Property ShortName As String
            Get
                Return msShortName
            End Get
        End Property

        ''' <summary>The plottable class ("Namespace.Class"), or "" for a function of the language itself.</summary>
        Public ReadOnly Property ClassName As String
            Get
                Return msClassName
            End Get
        End Property

        Public ReadOnly Property Category As String
            Get
                Return msCategory
            End Get
        End Property

        ''' <summary>The default parameters, comma separated.</summary>
        Public ReadOnly Property Params As String
            Get
                Return msParams
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return msDescription
            End Get
        End Property

        ''' <summary>The price data it takes, comma separated letters (O,H,L,C,V).</summary>
        Public ReadOnly Property Data As String
            Get
                Return msData
            End Get
        End Property

        Public ReadOnly Property LongOrShort As enuLongsShorts
            Get
                Return menuLongOrShort
            End Get
        End Property

        Public ReadOnly Property Tag As String
            Get
                Return msTag
            End Get
        End Property

        Public ReadOnly Property ExcludedUserTypes As Enums.ExcludedUserType
            Get
                Return menuExcludedUserTypes
            End Get
        End Property

    End Class

End Namespace
