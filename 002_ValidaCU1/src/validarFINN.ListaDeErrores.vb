' Declares, within the partial validarFINN class, a private enumeration of error codes and a
' private structure with the OFSTRUCT field layout. Both are private, so only code in
' validarFINN's partial parts can use them. The enum gives each error a fixed Integer value, and
' the structure groups byte, integer and byte-array fields.
Imports System.Data.OleDb
Imports System.Collections.Concurrent
Imports CAT

Partial Public Class validarFINN

#Region "Lista de Errores"
    ''' <summary>
    ''' Values run consecutively from 0 to 183 with no gaps or repeats, so each member maps to
    ''' exactly one Integer and a number can be cast back to its member. Because every value is
    ''' written explicitly, a new member needs its own unused number, and renumbering an existing
    ''' one changes what that number means.
    ''' </summary>
    Private Enum ListaDeErrores
        ''' <summary>
        ''' The first five members, 0 to 4, are general categories rather than numbered codes.
        ''' </summary>
        ER_Informacion = 0
        ER_Sintaxis = 1
        ER_DePrograma = 2
        ER_UsuarioCancelo = 3
        ER_MuyGrave = 4

        ''' <summary>
        ''' The numbered codes start at 5, so for ER_001 through ER_068 the value is the suffix plus
        ''' 4, for example ER_068 = 72.
        ''' </summary>
        ER_001 = 5
        ER_002 = 6
        ER_003 = 7
        ER_004 = 8
        ER_005 = 9
        ER_006 = 10
        ER_007 = 11
        ER_008 = 12
        ER_009 = 13
        ER_010 = 14
        ER_011 = 15
        ER_012 = 16
        ER_013 = 17
        ER_014 = 18
        ER_015 = 19
        ER_016 = 20
        ER_017 = 21
        ER_018 = 22
        ER_019 = 23
        ER_020 = 24
        ER_021 = 25
        ER_022 = 26
        ER_023 = 27
        ER_024 = 28
        ER_025 = 29
        ER_026 = 30
        ER_027 = 31
        ER_028 = 32
        ER_029 = 33
        ER_030 = 34
        ER_031 = 35
        ER_032 = 36
        ER_033 = 37
        ER_034 = 38
        ER_035 = 39
        ER_036 = 40
        ER_037 = 41
        ER_038 = 42
        ER_039 = 43
        ER_040 = 44
        ER_041 = 45
        ER_042 = 46
        ER_043 = 47
        ER_044 = 48
        ER_045 = 49
        ER_046 = 50
        ER_047 = 51
        ER_048 = 52
        ER_049 = 53
        ER_050 = 54
        ER_051 = 55
        ER_052 = 56
        ER_053 = 57
        ER_054 = 58
        ER_055 = 59
        ER_056 = 60
        ER_057 = 61
        ER_058 = 62
        ER_059 = 63
        ER_060 = 64
        ER_061 = 65
        ER_062 = 66
        ER_063 = 67
        ER_064 = 68
        ER_065 = 69
        ER_066 = 70
        ER_067 = 71
        ER_068 = 72
        ''' <summary>
        ''' The member after ER_068 is ER_070, with value 73, so from here on the value is the
        ''' suffix plus 3, for example ER_177 = 180.
        ''' </summary>
        ER_070 = 73
        ER_071 = 74
        ER_072 = 75
        ER_073 = 76
        ER_074 = 77
        ER_075 = 78
        ER_076 = 79
        ER_077 = 80
        ER_078 = 81
        ER_079 = 82
        ER_080 = 83
        ER_081 = 84
        ER_082 = 85
        ER_083 = 86
        ER_084 = 87
        ER_085 = 88
        ER_086 = 89
        ER_087 = 90
        ER_088 = 91
        ER_089 = 92
        ER_090 = 93
        ER_091 = 94
        ER_092 = 95
        ER_093 = 96
        ER_094 = 97
        ER_095 = 98
        ER_096 = 99
        ER_097 = 100
        ER_098 = 101
        ER_099 = 102
        ER_100 = 103
        ER_101 = 104
        ER_102 = 105
        ER_103 = 106
        ER_104 = 107
        ER_105 = 108
        ER_106 = 109
        ER_107 = 110
        ER_108 = 111
        ER_109 = 112
        ER_110 = 113
        ER_111 = 114
        ER_112 = 115
        ER_113 = 116
        ER_114 = 117
        ER_115 = 118
        ER_116 = 119
        ER_117 = 120
        ER_118 = 121
        ER_119 = 122
        ER_120 = 123
        ER_121 = 124
        ER_122 = 125
        ER_123 = 126
        ER_124 = 127
        ER_125 = 128
        ER_126 = 129
        ER_127 = 130
        ER_128 = 131
        ER_129 = 132
        ER_130 = 133
        ER_131 = 134
        ER_132 = 135
        ER_133 = 136
        ER_134 = 137
        ER_135 = 138
        ER_136 = 139
        ER_137 = 140
        ER_138 = 141
        ER_139 = 142
        ER_140 = 143
        ER_141 = 144
        ER_142 = 145
        ER_143 = 146
        ER_144 = 147
        ER_145 = 148
        ER_146 = 149
        ER_147 = 150
        ER_148 = 151
        ER_149 = 152
        ER_150 = 153
        ER_151 = 154
        ER_152 = 155
        ER_153 = 156
        ER_154 = 157
        ER_155 = 158
        ER_156 = 159
        ER_157 = 160
        ER_158 = 161
        ER_159 = 162
        ER_160 = 163
        ER_161 = 164
        ER_162 = 165
        ER_163 = 166
        ER_164 = 167
        ER_165 = 168
        ER_166 = 169
        ER_167 = 170
        ER_168 = 171
        ER_169 = 172
        ER_170 = 173
        ER_171 = 174
        ER_172 = 175
        ER_173 = 176
        ER_174 = 177
        ER_175 = 178
        ER_176 = 179
        ER_177 = 180
        ''' <summary>
        ''' Three named codes follow the numbered ones and take the values 181 to 183.
        ''' </summary>
        ER_AltaDiseminado = 181
        ER_Tipologia = 182
        ER_TablaSigeca = 183
    End Enum
#End Region

#Region "api windows"
    'funciones Api con OFSTRUCT
    Private Structure OFSTRUCT
        ''' <summary>
        ''' In a default instance, both Byte fields and all three Integer fields start at 0.
        ''' </summary>
        Public cBytes As Byte
        Public fFixedDisk As Byte
        Public nErrCode As Integer
        Public Reserved1 As Integer
        Public Reserved2 As Integer
        ''' <summary>
        ''' This is an array reference, not inline storage. The structure does not fix its length,
        ''' and it is Nothing in a default instance until an array is assigned.
        ''' </summary>
        Public szPathName As Byte()
    End Structure

#End Region

End Class
