' Test or production mode, each tagged with a one-letter string code.
Imports J2

Namespace APS_EPayments
Public Enum enumTestCode
    <StringReference("T")> TestSystem
    <StringReference("P")> ProductionSystem
End Enum
End Namespace
