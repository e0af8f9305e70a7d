Module OrderManagerHeader
#Region "Constants"
    'Order modifier constants for Stop Orders or Limit Orders '
    'NTOrderMod_Limit is a limit order, NTOrderMod_Stop is a stop order'
    'NTOrderMod_Market is a market order, NTOrderMod_StopLimit is a stoplimit order'
    Public Const NTOrderMod_Market As Integer = &H0
    Public Const NTOrderMod_Limit As Integer = &H1
    Public Const NTOrderMod_Stop As Integer = &H2
    ''' <summary>
    ''' These are plain codes, not bits: &amp;H3 equals &amp;H1 Or &amp;H2, so compare them with
    ''' equality.
    ''' </summary>
    Public Const NTOrderMod_StopLimit As Integer = &H3
    'Order modifier constants for Stop Orders or Limit Orders '

    'Order Time Frame Constants.'
    'NTOrderTimeFrame_Day tells the order it is only good for the  
    'duration of the bar or day.'
    'NTOrderTimeFrame_GoodTilCancel tells the order it is good until the user cancels it.'
    Public Const NTOrderTimeFrame_Day As Integer = &H0
    Public Const NTOrderTimeFrame_GoodTilCancel As Integer = &H1
    'Order Time Frame Constants.'

    'Order type constants for buy or Sell orders.'
    'NTOrderType_Buy is a buy order, NTOrderType_Sell, is a sell order.'
    Public Const NTOrderType_Buy As Integer = &H0
    Public Const NTOrderType_Sell As Integer = &H1
    'Order type constants for buy or Sell orders.'

    'Order status constants.'
    'NTOrderStatus_Open order has not been filled.'
    'NTOrderStatus_Filled order has been filled.'
    'NTOrderStatus_PartialFilled order has been partially filled.'
    'NTOrderStatus_Cancelled order has been cancelled.'
    'NTOrderStatus_NotExist order does not exist.'
    'NTOrderStatus_NotConnected order not connected.'
    'NTOrderStatus_Error order has an error.'
    'NTOrderStatus_UserRejected order rejected by the user.'
    'NTOrderStatus_BrokerRejected order rejected by the broker.'
    'NTOrderStatus_SentNoFeedback order sent to direct connect server.'
    Public Const NTOrderStatus_Open As Integer = &H0
    Public Const NTOrderStatus_Filled As Integer = &H1
    Public Const NTOrderStatus_PartialFilled As Integer = &H2
    Public Const NTOrderStatus_Cancelled As Integer = &H3
    Public Const NTOrderStatus_NotExist As Integer = &H4
    Public Const NTOrderStatus_NotConnected As Integer = &H5
    Public Const NTOrderStatus_Error As Integer = &H6
    Public Const NTOrderStatus_UserRejected As Integer = &H7
    Public Const NTOrderStatus_BrokerRejected As Integer = &H8
    Public Const NTOrderStatus_SentNoFeedback As Integer = &H9
    Public Const NTOrderStatus_CancelSentNoFeedback As Integer = &HA
    'Order status constants.'

    'Account info and position info constants.'
    'Justify Constants.'
    Public Const NTAccountInfo_RightAlign = &H0
    Public Const NTAccountInfo_LeftAlign = &H1
    Public Const NTAccountInfo_CenterAlign = &H2
    'Justify Constants.'

    'Color constants.'
    Public Const NTAccountInfo_DefaultColor = &H4
    Public Const NTAccountInfo_PositiveColor = &H8
    Public Const NTAccountInfo_NegativeColor = &H10
    Public Const NTAccountInfo_SignedColor = &H20
    'Color constants.'

    'Numeric Value Constants.'
    Public Const NTAccountInfo_IsStr = &H40
    Public Const NTAccountInfo_IsDollar = &H80
    Public Const NTAccountInfo_IsInteger = &H100
    'Numeric Value Constants.'
    'Account info and position info constants.'
#End Region
End Module
