''' <summary>
''' Decimal places by kind of number, for SupGenFormat.FormatStr (FormatCode: conversion factors)
''' </summary>
Public Enum FormatTypes As Integer
    FormatCode = 10
End Enum
