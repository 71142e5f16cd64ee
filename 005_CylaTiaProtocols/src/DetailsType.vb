''' <summary>
''' Criterion types of a mailbox filter as stored in the FilterCriteria table (column 1). The
''' values are the criterion indexes of FilterCriteria.GetCriteriaDescription and of
''' UpdateInboxRulesRequestProcessor.SetRuleConditions; the names with no criterion of their
''' own there take values outside that 1 to 27 range.
''' </summary>
Public Enum DetailsType
    SUBJECT_CONTAINS = 1
    BODY_CONTAINS = 2
    TO_MATCHING = 3
    CC_MATCHING = 4
    TO_OR_CC_MATCHING = 5
    PRIORITY_EQUALS_NORMAL = 6
    FROM_MATCHING = 7
    SIZE = 8
    HAS_ATTACHMENTS = 10
    SMTP_HEADER = 12
    ANTI_VIRUS_DETECTED = 15
    HEADER_FIELD_SET_TO_NOT_NULL = 101
    HEADER_FIELD_SET_TO_NULL = 102
    NOT_TO_ME = 103
    SAME_DOMAIN = 104
    SENSITIVITY_EQUALS = 105
    HAS_BEEN_RECEIVED = 106
    FORWARDED_TO_INTENDED_HOST = 107
    FORWARDING_AVOIDED = 108
    WAS_OPENED = 109
    GROUPWISE_SPECIFIED = 110
    DAYS = 111
    UID = 112
End Enum
