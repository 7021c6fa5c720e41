' Holds process-wide shared state and numeric codes for the automation library. The shared state
' covers the Selenium driver, the application JSON passed to URL lookups, mode flags and export
' paths. Integer constants identify operations, error conditions and browser choices.
' ValidateGSTIN reads g_AppValidateDetJSONStr and CONFIG_SEARCH_GSTIN_DATA from here.
Imports OpenQA.Selenium
Imports System.IO
Module GlobalConst
    Public g_driver As IWebDriver
    Public g_AppValidateDetJSONStr As String
    Public g_BusyOnlineMode As Boolean
    Public DEBUG_MODE As Boolean
    ''' <summary>
    ''' Declared as Object, so it holds a boxed Double 1.0, not an Integer.
    ''' </summary>
    Public AUTONETLIB_VER As Object = 1.0
    Public Const BROWSER_CHROME As Integer = 1
    Public Const BROWSER_EDGE As Integer = 2

    ''' <summary>
    ''' With no As clause, the type is inferred from the literal as Integer.
    ''' </summary>
    Public Const GSP_AUTOMATION = 98


    ''' <summary>
    ''' Resolved once, when the module is first used, to the folder holding the executing assembly.
    ''' </summary>
    Public ReadOnly g_DriverDirectory As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    ''' <summary>
    ''' Starts as the assembly folder, but is writable, so later code can redirect exports.
    ''' </summary>
    Public g_AppPathForExport As String = g_DriverDirectory

    Public Const GWS_RESPONSE_STATUS_SUCCESS As String = "success"
    Public Const GWS_RESPONSE_STATUS_FAILURE As String = "failure"

    Public Const CONFIG_SEARCH_GSTIN_DATA As Integer = 148

    ' GST Automation section - 5001 Onwards
    Public Const CONFIG_GST_AUTO_DOWNLOAD_REG_CERTIFICATE As Integer = 5001
    Public Const CONFIG_GST_AUTO_SEARCH_ORDER_DATA As Integer = 5002
    Public Const CONFIG_GST_AUTO_SEARCH_NOTICE_DATA As Integer = 5003
    Public Const CONFIG_GST_AUTO_DOWNLOAD_NOTICE As Integer = 5004
    Public Const CONFIG_GST_AUTO_DOWNLOAD_ORDER As Integer = 5005
    Public Const CONFIG_GST_AUTO_SEARCH_GSTIN_DATA As Integer = 5006
    Public Const CONFIG_GST_AUTO_DOWNLOAD_GSTR1_PDF As Integer = 5007
    Public Const CONFIG_GST_AUTO_CHALLAN_BANK_LIST As Integer = 5008
    Public Const CONFIG_GST_AUTO_CHALLAN_REMITBANK_LIST As Integer = 5009
    Public Const CONFIG_GST_AUTO_CREATE_CHALLAN As Integer = 5010
    ''' <summary>
    ''' No constant uses 5011; the sequence goes from 5010 to 5012.
    ''' </summary>
    Public Const CONFIG_GST_AUTO_DOWNLOAD_CHALLAN_PDF As Integer = 5012
    Public Const CONFIG_GST_AUTO_DOWNLOAD_GSTR3B_PDF As Integer = 5013
    Public Const CONFIG_GST_AUTO_CHROME_BROWSER_URL As Integer = 5014
    Public Const CONFIG_GST_AUTO_EDGE_BROWSER_URL As Integer = 5015
    Public Const CONFIG_GST_AUTO_AGGREGATE_TURNOVER As Integer = 5016
    Public Const CONFIG_GST_AUTO_DOWNLOAD_GSTR4_ANNUAL_PDF As Integer = 5017
    Public Const CONFIG_GST_AUTO_VIEW_FILING_DETAILS As Integer = 5018
    Public Const CONFIG_GST_AUTO_CHANGE_FILING_FREQUENCY As Integer = 5019
    Public Const CONFIG_GST_AUTO_DOWNLOAD_GSTR9_PDF As Integer = 5020

    ''' <summary>
    ''' Error codes run from 1 to 8.
    ''' </summary>
    Public Const ERR_INVALID_GSTIN As Integer = 1
    Public Const ERR_API_LIMIT_EXCEEDED As Integer = 2
    Public Const ERR_SELECT_VALID_FIN_YR As Integer = 3
    Public Const ERR_NULL_RESPONSE As Integer = 4
    Public Const ERR_INVALID_APP_DETAILS As Integer = 5
    Public Const ERR_NO_DATA_FOUND As Integer = 6
    Public Const ERR_INVALID_REQ_JSON As Integer = 7
    Public Const ERR_INVALID_BROWSER As Integer = 8

    ''' <summary>
    ''' Shares the value 1 with ERR_INVALID_GSTIN, so a bare number cannot show which code family it
    ''' came from.
    ''' </summary>
    Public Const GWS_ERR_REQTIMEOUT As Integer = 1

    'Selenium method call API
    Public Const SC_BFP_TDSTCS_LATEST_DLL_INFO As Integer = 6001
    ''' <summary>
    ''' Method-call codes start at 6001 and do not overlap the 5001-onward automation range.
    ''' </summary>
    Public Const SC_BFP_PAN_GET_CAPTCHA As Integer = 6002
    Public Const SC_BFP_PAN_VALIDATE As Integer = 6003
End Module
