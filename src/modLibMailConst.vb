''' <summary>
''' Names the custom message headers recording replied, read, tags, high-priority and receive-date
''' state, plus the standard In-Reply-To header.
''' </summary>
Friend Module modLibMailConst
	Public Const YMAILREPLIEDHEADER As String = "X-Message-Replied"
	Public Const YMAILREADHEADER As String = "X-Message-Read"
	Public Const YMAILTAGSHEADER As String = "X-Message-Tags"
	Public Const YMAILPRIORITYHEADER As String = "X-Message-HighPriority"
	Public Const YMAILRCVDATEHEADER As String = "X-Receive-Date"

	Public Const INREPLYTOHEADER As String = "In-Reply-To"
End Module
