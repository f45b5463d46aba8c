' Enumerates text encoding choices, each with a fixed integer value starting at zero.
Namespace Tiny.UDP


    Public Enum EncodingType As Integer
        [Default] = 0
        ASCII = 1
        Unicode = 2
        UTF7 = 3
        UTF8 = 4

    End Enum


End Namespace
