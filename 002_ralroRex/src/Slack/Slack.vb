' Shared Slack webhook and entity settings kept in public module fields, which any code in the
' program can read or assign.
Namespace Slack
Public Module Slack
    Public DefaultHook As xSlack.SlackHook
    Public DefaultEntity As xSlack.SlackEntity
    Public OpsHook As xSlack.SlackHook
    Public OpsMonitorHook As xSlack.SlackHook

    Public BCHook As xSlack.SlackHook

    Public DefaultLongSQL As xSlack.SlackHook
    Public DefaultImap As xSlack.SlackHook

    Public FirehoseHook As xSlack.SlackHook
End Module
End Namespace
