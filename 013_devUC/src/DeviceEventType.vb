''' <summary>
''' Names the event types as uppercase string constants, grouped by subject: device readiness and
''' state, messages, connections, contacts, peers, meetings and account, plus error and private.
''' Each constant has no As clause and takes its type from its string literal; Error and Private are
''' bracketed because both are keywords.
''' </summary>
Public Class DeviceEventType

    Public Const Ready = "READY"
    Public Const NotReady = "NOTREADY"
    Public Const StateUpdate = "STATEUPDATE"
    Public Const MessageUpdate = "MESSAGEUPDATE"
    Public Const MessageRemove = "MESSAGEREMOVE"
    Public Const ConnectionUpdate = "CONNECTIONUPDATE"
    Public Const ConnectionRemove = "CONNECTIONREMOVE"
    Public Const ConnectionComplete = "CONNECTIONCOMPLETE"
    Public Const ContactUpdate = "CONTACTUPDATE"
    Public Const ContactRemove = "CONTACTREMOVE"
    Public Const PeerRequest = "PEERREQUEST"
    Public Const PeerAccept = "PEERACCEPT"
    Public Const PeerReject = "PEERREJECT"
    Public Const PeerUpdate = "PEERUPDATE"
    Public Const PeerRemove = "PEERREMOVE"
    Public Const MeetingUpdate = "MEETINGUPDATE"
    Public Const MeetingRemove = "MEETINGREMOVE"
    Public Const AccountUpdate = "ACCOUNTUPDATE"
    Public Const [Error] = "ERROR"
    Public Const [Private] = "PRIVATE"


End Class
