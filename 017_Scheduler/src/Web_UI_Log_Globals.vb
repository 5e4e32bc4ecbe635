' Holds shared state for a log view: filter settings (date and time window, priority, type, error
' code, source, and text or regex match), display options and paging indexes. Every field is
' Friend, so all code in the assembly reads and writes the same values.
Option Strict On
Option Explicit On
Friend Module Web_UI_Log_Globals

	''' <summary>
	''' Starting at Date.MinValue and Date.MaxValue leaves the date range open at both ends.
	''' </summary>
	Friend Log_Date_Start As Date = Date.MinValue
	Friend Log_Date_End As Date = Date.MaxValue

	Friend Log_Time_Start_HR As Integer
	Friend Log_Time_End_HR As Integer
	Friend Log_Time_Start_MN As Integer
	Friend Log_Time_End_MN As Integer

	Friend Log_Priority As Integer
	Friend Log_Show_NoPri As Boolean = True
	Friend Log_Type As String = ""
	Friend Log_ErrorCode_ShowAll As Boolean = False
	Friend Log_ErrorCode As Integer
	Friend Log_From As String = ""
	Friend Log_Entry_Text As String = ""
	Friend Log_Entry_Regex As Boolean = False
	Friend Log_Hide_FE As Boolean = True

	Friend Log_Show_From As Boolean = False
	Friend Log_Auto_Update As Boolean = True
	Friend Log_Filter_SLider_Is_Open As Boolean = False
	''' <summary>
	''' A SortedList keeps its entries ordered by key, whatever order they are added in.
	''' </summary>
	Friend Log_Page_Start_Col As New SortedList
	Friend Log_Page_Filtered_Start_Index As Integer
	Friend Log_Page_Filtered_Last_Index As Integer
	Friend Log_Page_Previous_Page_Start_Index As Integer
	''' <summary>
	''' Fixed page length of 1000 entries.
	''' </summary>
	Friend Const LOG_PAGE_SIZE As Integer = 1000
	Friend GetLogHTML_LastID As Integer
	Friend Log_Page_Index As Integer


End Module
