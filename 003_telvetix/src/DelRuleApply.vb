''' <summary>
''' Rule callback that turns the incoming string value into a new one, given the calling rule.
''' </summary>
Public Delegate Function DelRuleApply(ByVal BeforeVlaue As String, ByVal Caller As SE_Rule) As String
