' Stand-in for the product library's canvas model (ProspectDirector.Services enums), written from the tool's callers.
Namespace ProspectDirector.Services.Canvas
    Public Enum ElementContextScope
        Entity
        [Global]
    End Enum
    Public Enum VariableSource
        Local
    End Enum
    Public Enum ParameterType
        [String]
        Text
        Report
        [Boolean]
        Script
    End Enum
End Namespace

Namespace ProspectDirector.Services.Variables
    Public Enum VariableType
        [Boolean]
        Number
    End Enum
End Namespace
