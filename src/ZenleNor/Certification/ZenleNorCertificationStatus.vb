' Certification outcomes numbered 0 to 4; an unassigned value reads Certified.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum ZenleNorCertificationStatus
    Certified = 0
    CertifiedWithMonitoring
    Blocked
    IncompleteGovernance
    EvidenceDeclared
End Enum

End Namespace
