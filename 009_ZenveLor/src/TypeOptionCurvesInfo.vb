<System.Runtime.InteropServices.Guid("EA66C424-4A5B-4B20-B3F0-17AEB52A2E76")> _
Public Structure TypeOptionCurvesInfo
    ''' <summary>
    ''' colPositions is Nothing in a default instance; creating the structure does not create the
    ''' list.
    ''' </summary>
    Dim colPositions As List(Of CPositionInfo)
    Dim fStockPrice As Single


    Dim fPositionValueAtEntry As Single

    ''This will be shown in control but the developer needs to take care of the visualization 
    Dim dStartDate As Date
    Dim dEndDate As Date
    Dim bDirty As Boolean
    Dim fCommissionPerContract As Single


    '2.4.2012 Optional multiplier date that allows us to set the correct multiplier 
    Dim dMultiplierDate As Date
    Dim bDrawFixedLoss As Boolean
    Dim fFixedLoss As Single
    Dim bDrawFixedProfit As Boolean
    Dim fFixedProfit As Single

    Dim bLabelPercGain As Boolean
    Dim bLabelPoints As Boolean
    Dim bLabelTotalGain As Boolean
    ''' <summary>
    ''' This enum is nested inside IOptionFinderSettings, so it must be qualified with that name.
    ''' </summary>
    Dim nOptionLabelJustify As IOptionFinderSettings.enuOptionLabelJustify
End Structure
