Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports ADODB
Imports System.Data.Common
Imports CatAutocad
Imports ValidaCU1.modConvCoordenadas
Imports GeoAPI.CoordinateSystems
Imports GeoAPI.CoordinateSystems.Transformations

Partial Public Class validarFINN

    ''' <summary>
    ''' Fills the catalogue of validation errors. Each slot of listaErrores gets a description and a
    ''' level, and the same pair is then copied into erroreshtml under the same index. Because of
    ''' this copy, the in-memory list and the HTML report agree as long as the three lines of each
    ''' block stay together. listaErrores must already have slots up to 183, and erroreshtml must
    ''' exist, before this runs.
    ''' </summary>
    Private Sub IniciaLog()

        ' Any failure in the assignments below jumps to the handler at the end, for example an
        ' index past the end of listaErrores. Entries are written top to bottom, so after a
        ' failure every slot after the failing one is left as it was.
        On Error GoTo ERROR_IniciaLog

        ' Slots 0 to 4 are general conditions with no numeric code; numbered codes start at slot
        ' 5. Slot 0 is the only entry at information level.
        listaErrores(0).Descripcion = "Información"
        ' Levels do not follow index order: slot 0 is information, slot 1 minor, slots 2 and 3
        ' fatal and slot 4 serious, so no range of indexes can be taken to stand for a single
        ' level.
        listaErrores(0).Nivel = LEVEL_ERROR.LEVEL_INFORMACION
        ' The report copy reads the values back from listaErrores, so a change to the text or the
        ' level belongs in the two lines above, not in this call.
        erroreshtml.setElemListaErrores(0, listaErrores(0).Descripcion, listaErrores(0).Nivel)

        ' Slots 2, 3 and 183 are the only fatal entries, so a program error and a user
        ' cancellation carry the same level.
        listaErrores(2).Descripcion = "Error de programa"
        listaErrores(2).Nivel = LEVEL_ERROR.LEVEL_FATAL
        ' Each block calls the report last because the call reads Descripcion and Nivel back from
        ' the slot. If it were moved above either assignment, it would copy what the slot held
        ' before, and the list and the report would then disagree for that index.
        erroreshtml.setElemListaErrores(2, listaErrores(2).Descripcion, listaErrores(2).Nivel)

        ' Like slots 0, 1 and 2, this text has no numeric prefix, so in both the list and the
        ' report the cancellation entry is told apart from the coded ones only by its index.
        listaErrores(3).Descripcion = "El usuario canceló"
        listaErrores(3).Nivel = LEVEL_ERROR.LEVEL_FATAL
        ' The index given to the report must match the one used in the two assignments above. A
        ' different number would put the cancellation text in the report under another slot while
        ' listaErrores keeps it at slot 3.
        erroreshtml.setElemListaErrores(3, listaErrores(3).Descripcion, listaErrores(3).Nivel)

        ' Slot 1 is written after slots 2 and 3. Each block touches only its own slot, so only the
        ' index matters, not the order of the blocks.
        listaErrores(1).Descripcion = "Error de sintaxis"
        ' Syntax errors get the minor level. That is lower than the serious level of slot 4 and
        ' the fatal level of slots 2 and 3, even though slot 1 has the smallest index of the four.
        listaErrores(1).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(1, listaErrores(1).Descripcion, listaErrores(1).Nivel)

        ' The wording of slot 4 says processing stops, yet the level stored is serious, the same
        ' as most numbered codes, and not the fatal level of slots 2 and 3. The severity this
        ' method records is the Nivel value, not the words of the message.
        listaErrores(4).Descripcion = "Error MUY GRAVE, no se continua el proceso"
        listaErrores(4).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(4, listaErrores(4).Descripcion, listaErrores(4).Nivel)

        ' From here to slot 72 the slot index is the code plus 4. For example, slot 5 holds 001,
        ' slot 6 holds 002 and slot 72 holds 068.
        listaErrores(5).Descripcion = "001 - Clave de movimiento errónea."
        ' Within codes 001 to 177 every entry is either serious or minor. Serious is the common
        ' case; the minor entries appear in short runs, such as 033 to 035 and 053 to 055, or
        ' singly.
        listaErrores(5).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        ' The string read back here still holds its code prefix, so the report shows "001 - "
        ' followed by the text. This method keeps the code only inside the description and stores
        ' no separate number for it.
        erroreshtml.setElemListaErrores(5, listaErrores(5).Descripcion, listaErrores(5).Nivel)

        ' Codes 002 and 003 form an opposite pair on whether the property exists in the register.
        ' Codes 030 and 031 at slots 34 and 35 are the same pair for a segment, and all four are
        ' serious.
        listaErrores(6).Descripcion = "002 - La finca no existe en catastro."
        listaErrores(6).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(6, listaErrores(6).Descripcion, listaErrores(6).Nivel)

        listaErrores(7).Descripcion = "003 - La finca ya existe en catastro."
        listaErrores(7).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(7, listaErrores(7).Descripcion, listaErrores(7).Nivel)

        listaErrores(8).Descripcion = "004 - El ejercicio de ponencia no es correcto."
        listaErrores(8).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(8, listaErrores(8).Descripcion, listaErrores(8).Nivel)

        ' Code 005 checks the road code, while 056 at slot 60 and 062 at slot 66 cover the
        ' tributary and fiscal road codes; all three are serious.
        listaErrores(9).Descripcion = "005 - El código de vía es erróneo."
        listaErrores(9).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(9, listaErrores(9).Descripcion, listaErrores(9).Nivel)

        listaErrores(10).Descripcion = "006 - La formula de calculo no esta definida."
        listaErrores(10).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(10, listaErrores(10).Descripcion, listaErrores(10).Nivel)

        ' Code 007 rejects a zero plot area, and code 008 in the next slot reports a plot that has
        ' built areas. Both are serious, so an empty plot and a plot with construction carry the
        ' same weight.
        listaErrores(11).Descripcion = "007 - La superficie del solar no debe ser cero."
        listaErrores(11).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(11, listaErrores(11).Descripcion, listaErrores(11).Nivel)

        ' Three entries describe a plot that carries construction data: 008 here, 118 at slot 121
        ' and 152 at slot 155. They name built areas, construction elements and construction units
        ' in turn, and all three are serious.
        listaErrores(12).Descripcion = "008 - Solar con superficies construidas."
        listaErrores(12).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(12, listaErrores(12).Descripcion, listaErrores(12).Nivel)

        ' Code 009 compares built area with the sum of above-ground and below-ground parts. Code
        ' 080 at slot 83 compares built area with the property, and both are serious.
        listaErrores(13).Descripcion = "009 - La superficie construida no = sobre + bajo."
        listaErrores(13).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(13, listaErrores(13).Descripcion, listaErrores(13).Nivel)

        ' The 20 percent appears only inside the message string. This method stores no threshold
        ' as a number, so the figure the user reads comes from this literal alone.
        listaErrores(14).Descripcion = "010 - Superficie cubierta mayor que solar, más del 20%."
        listaErrores(14).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(14, listaErrores(14).Descripcion, listaErrores(14).Nivel)

        listaErrores(15).Descripcion = "011 - Código de uso erróneo."
        listaErrores(15).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(15, listaErrores(15).Descripcion, listaErrores(15).Nivel)

        listaErrores(16).Descripcion = "012 - Tipo de reparto de vuelo erróneo."
        listaErrores(16).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(16, listaErrores(16).Descripcion, listaErrores(16).Nivel)

        ' Codes 013 and 014 check the movement date and the alteration date separately. Code 015
        ' in slot 19 concerns a segment changed in the database after the check, and all three are
        ' serious.
        listaErrores(17).Descripcion = "013 - La fecha de movimiento es errónea."
        listaErrores(17).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(17, listaErrores(17).Descripcion, listaErrores(17).Nivel)

        listaErrores(18).Descripcion = "014 - La fecha de alteración es errónea."
        listaErrores(18).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(18, listaErrores(18).Descripcion, listaErrores(18).Nivel)

        listaErrores(19).Descripcion = "015 - La fecha modif. del segmento en BD posterior a chequeo"
        listaErrores(19).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(19, listaErrores(19).Descripcion, listaErrores(19).Nivel)

        listaErrores(20).Descripcion = "016 - Parcela Catastral sin informar."
        listaErrores(20).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(20, listaErrores(20).Descripcion, listaErrores(20).Nivel)

        listaErrores(21).Descripcion = "017 - El numero de segmento es erróneo."
        listaErrores(21).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(21, listaErrores(21).Descripcion, listaErrores(21).Nivel)

        listaErrores(22).Descripcion = "018 - La superficie del segmento es errónea."
        listaErrores(22).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(22, listaErrores(22).Descripcion, listaErrores(22).Nivel)

        ' Codes 019 and 100 both concern street sections. Code 019 is a section outside the
        ' valuation, code 100 at slot 103 is wrong sections within the property, and both are
        ' serious.
        listaErrores(23).Descripcion = "019 - Tramo no incluido en ponencia."
        listaErrores(23).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(23, listaErrores(23).Descripcion, listaErrores(23).Nivel)

        listaErrores(24).Descripcion = "020 - Valor a aplicar es erróneo para fachada."
        listaErrores(24).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(24, listaErrores(24).Descripcion, listaErrores(24).Nivel)


        ' Codes 021 and 048 (slot 52) both reject a value type, the first in general and the
        ' second for the theoretical impact; both are serious.
        listaErrores(25).Descripcion = "021 - Tipo de valor a aplicar incorrecto."
        listaErrores(25).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(25, listaErrores(25).Descripcion, listaErrores(25).Nivel)

        ' Codes 022 to 029, in slots 26 to 33, cover land correction coefficients, and all eight
        ' are serious.
        listaErrores(26).Descripcion = "022 - Coeficiente corrector de suelo número fachadas erróneo."
        listaErrores(26).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(26, listaErrores(26).Descripcion, listaErrores(26).Nivel)

        listaErrores(27).Descripcion = "023 - Coeficientes correctores de suelo mal cumplimentados."
        listaErrores(27).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(27, listaErrores(27).Descripcion, listaErrores(27).Nivel)

        listaErrores(28).Descripcion = "024 - Coeficiente futuros viales incompatible inedificabilidad temporal."
        listaErrores(28).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(28, listaErrores(28).Descripcion, listaErrores(28).Nivel)

        ' The spacing and punctuation of this text are copied unchanged into both stores, so any
        ' text comparison against this entry must match them character for character.
        listaErrores(29).Descripcion = "025 - Coeficiente  fondo excesivo incompatible. tipo de fachada"
        listaErrores(29).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(29, listaErrores(29).Descripcion, listaErrores(29).Nivel)

        listaErrores(30).Descripcion = "026 - Coeficiente V.P.P. incompatible con construcción."
        listaErrores(30).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(30, listaErrores(30).Descripcion, listaErrores(30).Nivel)

        listaErrores(31).Descripcion = "027 - Coeficientes conjuntos incompatibles calculo suelo."
        listaErrores(31).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(31, listaErrores(31).Descripcion, listaErrores(31).Nivel)

        listaErrores(32).Descripcion = "028 - Coeficiente apreciación/depreciación económica fuera de rango."
        listaErrores(32).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(32, listaErrores(32).Descripcion, listaErrores(32).Nivel)

        listaErrores(33).Descripcion = "029 - Coeficiente cargas singulares"
        listaErrores(33).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(33, listaErrores(33).Descripcion, listaErrores(33).Nivel)

        listaErrores(34).Descripcion = "030 - El segmento no existe en catastro."
        listaErrores(34).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(34, listaErrores(34).Descripcion, listaErrores(34).Nivel)

        listaErrores(35).Descripcion = "031 - El segmento ya existe en catastro."
        listaErrores(35).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(35, listaErrores(35).Descripcion, listaErrores(35).Nivel)

        listaErrores(36).Descripcion = "032 - Falta longitud de fachada"
        listaErrores(36).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(36, listaErrores(36).Descripcion, listaErrores(36).Nivel)

        ' Stair, floor and door codes 033 to 035 are minor. The fiscal versions of the same
        ' fields, 065 to 067, are serious.
        listaErrores(37).Descripcion = "033 - Código de escalera erróneo."
        listaErrores(37).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(37, listaErrores(37).Descripcion, listaErrores(37).Nivel)

        listaErrores(38).Descripcion = "034 - Código de planta   erróneo."
        listaErrores(38).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(38, listaErrores(38).Descripcion, listaErrores(38).Nivel)

        listaErrores(39).Descripcion = "035 - Código de puerta   erróneo."
        listaErrores(39).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(39, listaErrores(39).Descripcion, listaErrores(39).Nivel)

        ' Serious level resumes with 036 after the three minor location codes. Construction and
        ' reform data from 036 to 043, slots 40 to 47, are all serious.
        listaErrores(40).Descripcion = "036 - Fecha de construcción errónea."
        listaErrores(40).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(40, listaErrores(40).Descripcion, listaErrores(40).Nivel)

        listaErrores(41).Descripcion = "037 - Indicador de tipo de reforma erróneo."
        listaErrores(41).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(41, listaErrores(41).Descripcion, listaErrores(41).Nivel)

        listaErrores(42).Descripcion = "038 - Fecha de reforma errónea."
        listaErrores(42).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(42, listaErrores(42).Descripcion, listaErrores(42).Nivel)

        listaErrores(43).Descripcion = "039 - Indicador de local interior erróneo."
        listaErrores(43).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(43, listaErrores(43).Descripcion, listaErrores(43).Nivel)


        listaErrores(44).Descripcion = "040 - Código de destino erróneo."
        listaErrores(44).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(44, listaErrores(44).Descripcion, listaErrores(44).Nivel)

        listaErrores(45).Descripcion = "041 - Estado de conservación erróneo."
        listaErrores(45).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(45, listaErrores(45).Descripcion, listaErrores(45).Nivel)

        listaErrores(46).Descripcion = "042 - Tipología de construcción errónea."
        listaErrores(46).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(46, listaErrores(46).Descripcion, listaErrores(46).Nivel)

        listaErrores(47).Descripcion = "043 - Elemento común incompatible con cargo."
        listaErrores(47).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(47, listaErrores(47).Descripcion, listaErrores(47).Nivel)

        ' The angle-bracket text is stored exactly as written; nothing in this method fills it in.
        listaErrores(48).Descripcion = "044 - Tipo de reparto erróneo.  <T  > <A  >"
        listaErrores(48).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(48, listaErrores(48).Descripcion, listaErrores(48).Nivel)

        ' Codes 044 and 045 share the words Tipo de reparto erróneo and differ only in the
        ' bracketed letters, T and A there against L and C here. The letters are therefore what
        ' tell the two messages apart.
        listaErrores(49).Descripcion = "045 - Tipo de reparto erróneo.  < L > < C >"
        listaErrores(49).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(49, listaErrores(49).Descripcion, listaErrores(49).Nivel)

        ' This entry carries code 046 and sits between slots 49 and 51. It is addressed through
        ' NUM_MAX_ERRORES instead of a literal index, so changing that constant moves the entry to
        ' another slot.
        listaErrores(NUM_MAX_ERRORES).Descripcion = "046 - Forma de reparto debe ser 1, 2, 3, 4"
        ' If this constant equals an index used elsewhere in this method, whichever block runs
        ' later overwrites the other in both stores, because each block writes its slot outright.
        listaErrores(NUM_MAX_ERRORES).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(NUM_MAX_ERRORES, listaErrores(NUM_MAX_ERRORES).Descripcion, listaErrores(NUM_MAX_ERRORES).Nivel)

        ' Code 047 links sharing form 4, from the range given in 046, with the <T> type named in
        ' 044. All three are serious.
        listaErrores(51).Descripcion = "047 - Forma de reparto 4 incompatible con <T>"
        listaErrores(51).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(51, listaErrores(51).Descripcion, listaErrores(51).Nivel)

        listaErrores(52).Descripcion = "048 - Tipo valor erróneo para repercusión teórica."
        listaErrores(52).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(52, listaErrores(52).Descripcion, listaErrores(52).Nivel)

        listaErrores(53).Descripcion = "049 - Categoría predominante errónea."
        listaErrores(53).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(53, listaErrores(53).Descripcion, listaErrores(53).Nivel)

        ' Codes 050 and 051 (slots 54 and 55) are the joint-coefficient counterparts of 023 and
        ' 027. In each pair one code covers badly filled data and the other covers
        ' incompatibility.
        listaErrores(54).Descripcion = "050 - Coeficientes correctores conjuntos mal cumplimentados."
        listaErrores(54).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(54, listaErrores(54).Descripcion, listaErrores(54).Nivel)

        listaErrores(55).Descripcion = "051 - Coeficientes correctores conjuntos incompatibles."
        listaErrores(55).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(55, listaErrores(55).Descripcion, listaErrores(55).Nivel)


        listaErrores(56).Descripcion = "052 - Identificación reparto errónea."
        listaErrores(56).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(56, listaErrores(56).Descripcion, listaErrores(56).Nivel)

        ' Codes 053 to 055 are a run of three minor entries. Code 053 flags a single sharing
        ' coefficient above 100 only as minor, whereas 087 at slot 90, a sum of sharing
        ' coefficients that is not 100, is serious.
        listaErrores(57).Descripcion = "053 - Coeficiente de reparto mayor de 100."
        listaErrores(57).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(57, listaErrores(57).Descripcion, listaErrores(57).Nivel)

        listaErrores(58).Descripcion = "054 - Caracteres de control erróneos."
        listaErrores(58).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(58, listaErrores(58).Descripcion, listaErrores(58).Nivel)

        listaErrores(59).Descripcion = "055 - Numero fijo erróneo."
        listaErrores(59).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(59, listaErrores(59).Descripcion, listaErrores(59).Nivel)

        ' The serious level resumes at 056, straight after the minor run of 053 to 055.
        listaErrores(60).Descripcion = "056 - Código de vía tributaria erróneo."
        listaErrores(60).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(60, listaErrores(60).Descripcion, listaErrores(60).Nivel)

        ' Codes whose text says a value will be replaced or changed during loading (057, 102, 166)
        ' are all minor, not serious.
        listaErrores(61).Descripcion = "057 - D.N.I./N.I.F. erróneo. Se asignara * ."
        listaErrores(61).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(61, listaErrores(61).Descripcion, listaErrores(61).Nivel)

        ' Codes 058 to 064 check the holder's name and fiscal address fields, and all of them are
        ' serious. The stair, floor and door parts of that address follow at 065 to 067.
        listaErrores(62).Descripcion = "058 - Apellidos y nombre erróneo."
        listaErrores(62).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(62, listaErrores(62).Descripcion, listaErrores(62).Nivel)

        listaErrores(63).Descripcion = "059 - Delegación fiscal errónea."
        listaErrores(63).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(63, listaErrores(63).Descripcion, listaErrores(63).Nivel)

        listaErrores(64).Descripcion = "060 - Código de municipio fiscal erróneo."
        listaErrores(64).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(64, listaErrores(64).Descripcion, listaErrores(64).Nivel)

        listaErrores(65).Descripcion = "061 - Municipio fiscal sin cumplimentar."
        listaErrores(65).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(65, listaErrores(65).Descripcion, listaErrores(65).Nivel)

        listaErrores(66).Descripcion = "062 - Código de vía fiscal erróneo."
        listaErrores(66).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(66, listaErrores(66).Descripcion, listaErrores(66).Nivel)

        listaErrores(67).Descripcion = "063 - Vía fiscal no cumplimentada."
        listaErrores(67).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(67, listaErrores(67).Descripcion, listaErrores(67).Nivel)

        listaErrores(68).Descripcion = "064 - Sigla fiscal errónea."
        listaErrores(68).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(68, listaErrores(68).Descripcion, listaErrores(68).Nivel)

        listaErrores(69).Descripcion = "065 - Código de escalera fiscal erróneo."
        listaErrores(69).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(69, listaErrores(69).Descripcion, listaErrores(69).Nivel)

        listaErrores(70).Descripcion = "066 - Código de planta fiscal   erróneo."
        listaErrores(70).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(70, listaErrores(70).Descripcion, listaErrores(70).Nivel)

        listaErrores(71).Descripcion = "067 - Código de puerta fiscal   erróneo."
        listaErrores(71).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(71, listaErrores(71).Descripcion, listaErrores(71).Nivel)

        listaErrores(72).Descripcion = "068 - Coeficiente de propiedad erróneo."
        listaErrores(72).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(72, listaErrores(72).Descripcion, listaErrores(72).Nivel)

        ' There is no code 069. From this slot on, the slot index is the code plus 3: slot 73
        ' holds 070, slot 127 holds 124 and slot 180 holds 177. The number in the text therefore
        ' does not give the slot; a lookup must go by index.
        listaErrores(73).Descripcion = "070 - Indicador coeficiente precio venta erróneo."
        listaErrores(73).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(73, listaErrores(73).Descripcion, listaErrores(73).Nivel)

        listaErrores(74).Descripcion = "071 - Datos coeficiente precio venta erróneos."
        listaErrores(74).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(74, listaErrores(74).Descripcion, listaErrores(74).Nivel)

        listaErrores(75).Descripcion = "072 - Indicador de tipo de propiedad erróneo."
        listaErrores(75).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(75, listaErrores(75).Descripcion, listaErrores(75).Nivel)

        ' Code 073 checks a previous identity number and is serious. It is separate from 057 at
        ' slot 61, which is minor.
        listaErrores(76).Descripcion = "073 - DNI anterior erróneo."
        listaErrores(76).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(76, listaErrores(76).Descripcion, listaErrores(76).Nivel)

        listaErrores(77).Descripcion = "074 - Expediente erróneo."
        listaErrores(77).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(77, listaErrores(77).Descripcion, listaErrores(77).Nivel)

        ' Codes 075 and 076 are record-level faults: a property record not included in the cinta
        ' and a duplicated record, both serious.
        listaErrores(78).Descripcion = "075 - Registro de finca no incluido en cinta."
        listaErrores(78).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(78, listaErrores(78).Descripcion, listaErrores(78).Nivel)

        listaErrores(79).Descripcion = "076 - Registro duplicado."
        listaErrores(79).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(79, listaErrores(79).Descripcion, listaErrores(79).Nivel)

        ' Of the three codes for missing data, only 077, for land data, is serious. Code 078 for
        ' construction and 079 for charges, in the next two slots, are minor.
        listaErrores(80).Descripcion = "077 - No quedan datos de suelo en la finca."
        listaErrores(80).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(80, listaErrores(80).Descripcion, listaErrores(80).Nivel)

        listaErrores(81).Descripcion = "078 - No quedan datos de construcción en la finca."
        listaErrores(81).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(81, listaErrores(81).Descripcion, listaErrores(81).Nivel)

        listaErrores(82).Descripcion = "079 - No quedan datos de cargo en la finca."
        listaErrores(82).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(82, listaErrores(82).Descripcion, listaErrores(82).Nivel)

        listaErrores(83).Descripcion = "080 - Superficie construida distinta de finca"
        listaErrores(83).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(83, listaErrores(83).Descripcion, listaErrores(83).Nivel)

        listaErrores(84).Descripcion = "081 - Faltan cargos propietario suelo o vuelo."
        listaErrores(84).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(84, listaErrores(84).Descripcion, listaErrores(84).Nivel)

        ' Code 082, the SUELO or VUELO ownership total, is serious, whereas 083 in the next slot,
        ' the ownership total of the charges, is minor.
        listaErrores(85).Descripcion = "082 - Total coeficiente propiedad  SUELO o VUELO erróneo."
        listaErrores(85).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(85, listaErrores(85).Descripcion, listaErrores(85).Nivel)

        listaErrores(86).Descripcion = "083 - Total coeficiente propiedad de los cargos erróneo."
        listaErrores(86).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(86, listaErrores(86).Descripcion, listaErrores(86).Nivel)

        listaErrores(87).Descripcion = "084 - Mas de 1 cargo para propiedad única."
        listaErrores(87).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(87, listaErrores(87).Descripcion, listaErrores(87).Nivel)

        listaErrores(88).Descripcion = "085 - Faltan construcciones para repercusión teórica TV=T"
        listaErrores(88).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(88, listaErrores(88).Descripcion, listaErrores(88).Nivel)

        ' Codes 086 to 091, in slots 89 to 94, concern the sharing of common elements and are all
        ' serious.
        listaErrores(89).Descripcion = "086 - Falta reparto para elemento común."
        listaErrores(89).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(89, listaErrores(89).Descripcion, listaErrores(89).Nivel)

        listaErrores(90).Descripcion = "087 - La suma de coeficientes de reparto no es 100 ."
        listaErrores(90).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(90, listaErrores(90).Descripcion, listaErrores(90).Nivel)

        listaErrores(91).Descripcion = "088 - Existen repartos para común tipo T%."
        listaErrores(91).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(91, listaErrores(91).Descripcion, listaErrores(91).Nivel)

        listaErrores(92).Descripcion = "089 - Tipo reparto incompatible con repartos."
        listaErrores(92).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(92, listaErrores(92).Descripcion, listaErrores(92).Nivel)

        listaErrores(93).Descripcion = "090 - Falta l. normal / cargo. indicado en reparto."
        listaErrores(93).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(93, listaErrores(93).Descripcion, listaErrores(93).Nivel)


        listaErrores(94).Descripcion = "091 - E. normal indicado por reparto es común."
        listaErrores(94).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(94, listaErrores(94).Descripcion, listaErrores(94).Nivel)

        ' Codes 092 and 093 are the two sides of one link: a charge with no premises and premises
        ' with no charge. Both are serious.
        listaErrores(95).Descripcion = "092 - Cargo sin locales asociados."
        listaErrores(95).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(95, listaErrores(95).Descripcion, listaErrores(95).Nivel)

        listaErrores(96).Descripcion = "093 - Local sin cargo asociado."
        listaErrores(96).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(96, listaErrores(96).Descripcion, listaErrores(96).Nivel)

        listaErrores(97).Descripcion = "094 - Elementos de reparto sin informar."
        listaErrores(97).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(97, listaErrores(97).Descripcion, listaErrores(97).Nivel)

        listaErrores(98).Descripcion = "095 - Numero de cargo erróneo."
        listaErrores(98).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(98, listaErrores(98).Descripcion, listaErrores(98).Nivel)

        ' Codes 096 and 098 both refer to movement reason and file type, 096 for a wrong value and
        ' 098 for a missing one. Code 101 at slot 104 covers a movement that does not fit the
        ' file.
        listaErrores(99).Descripcion = "096 - Motivo movimiento/tipo expediente erróneo."
        listaErrores(99).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(99, listaErrores(99).Descripcion, listaErrores(99).Nivel)

        listaErrores(100).Descripcion = "097 - Indicador de uso agrario erróneo."
        listaErrores(100).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(100, listaErrores(100).Descripcion, listaErrores(100).Nivel)

        listaErrores(101).Descripcion = "098 - Motivo movimiento. tipo expediente no cumplimentado."
        listaErrores(101).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(101, listaErrores(101).Descripcion, listaErrores(101).Nivel)

        listaErrores(102).Descripcion = "099 - Local normal con repartos asociados."
        listaErrores(102).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(102, listaErrores(102).Descripcion, listaErrores(102).Nivel)

        listaErrores(103).Descripcion = "100 - Existen tramos erróneos en la finca."
        listaErrores(103).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(103, listaErrores(103).Descripcion, listaErrores(103).Nivel)

        listaErrores(104).Descripcion = "101 - Movimiento incompatible con expediente."
        listaErrores(104).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(104, listaErrores(104).Descripcion, listaErrores(104).Nivel)

        ' Code 102 and code 177 at slot 180 both concern a NIF already held by another holder.
        ' Code 102 says an asterisk will be assigned and 177 says nothing is updated, and both are
        ' minor.
        listaErrores(105).Descripcion = "102 - NIF existe para otro titular. Se asignara * ."
        listaErrores(105).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(105, listaErrores(105).Descripcion, listaErrores(105).Nivel)

        listaErrores(106).Descripcion = "103 - Finca en proceso de modificación."
        listaErrores(106).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(106, listaErrores(106).Descripcion, listaErrores(106).Nivel)

        listaErrores(107).Descripcion = "104 - Nombre del país erróneo."
        listaErrores(107).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(107, listaErrores(107).Descripcion, listaErrores(107).Nivel)

        ' Code 105 checks the format of the cadastral reference. A reference of the wrong kind for
        ' a new property is covered separately, without a code, at slot 181.
        listaErrores(108).Descripcion = "105 - Formato de la Ref. Catastral incorrecto."
        listaErrores(108).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(108, listaErrores(108).Descripcion, listaErrores(108).Nivel)

        listaErrores(109).Descripcion = "106 - La forma de calculo no admite elementos comunes."
        listaErrores(109).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(109, listaErrores(109).Descripcion, listaErrores(109).Nivel)

        ' Code 107 has the same wording as code 127 in slot 130. This one is serious and that one
        ' is minor, so an entry cannot be identified by its text alone.
        listaErrores(110).Descripcion = "107 - Fecha de alteración anterior a B. Datos."
        listaErrores(110).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(110, listaErrores(110).Descripcion, listaErrores(110).Nivel)

        ' Codes 108 and 109 separate a malformed construction-unit code from one that does not
        ' exist. Both are serious.
        listaErrores(111).Descripcion = "108 - Código de U. Constructiva erróneo."
        listaErrores(111).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(111, listaErrores(111).Descripcion, listaErrores(111).Nivel)

        listaErrores(112).Descripcion = "109 - Unidad Constructiva inexistente."
        listaErrores(112).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(112, listaErrores(112).Descripcion, listaErrores(112).Nivel)

        listaErrores(113).Descripcion = "110 - Tasa o declaración incompatible con tipo expediente."
        listaErrores(113).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(113, listaErrores(113).Descripcion, listaErrores(113).Nivel)

        ' Codes 110, 111, 115, 120, 124, 133, 153 and 176 all mention the fee (tasa) in their
        ' text, and every one of them is serious.
        listaErrores(114).Descripcion = "111 - No hay declaración y figura Tasa."
        listaErrores(114).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(114, listaErrores(114).Descripcion, listaErrores(114).Nivel)

        ' Codes 112 to 117 check that one file is consistent across properties and records, and
        ' all six are serious.
        listaErrores(115).Descripcion = "112 - Varios movimientos a finca con el mismo expediente."
        listaErrores(115).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(115, listaErrores(115).Descripcion, listaErrores(115).Nivel)

        listaErrores(116).Descripcion = "113 - Expediente de finca única para varias fincas."
        listaErrores(116).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(116, listaErrores(116).Descripcion, listaErrores(116).Nivel)

        listaErrores(117).Descripcion = "114 - El mismo expediente con distintas carac."
        listaErrores(117).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(117, listaErrores(117).Descripcion, listaErrores(117).Nivel)

        listaErrores(118).Descripcion = "115 - El expediente figura con diferentes datos tasa."
        listaErrores(118).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(118, listaErrores(118).Descripcion, listaErrores(118).Nivel)

        listaErrores(119).Descripcion = "116 - Expediente Gerencia inexistente."
        listaErrores(119).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(119, listaErrores(119).Descripcion, listaErrores(119).Nivel)

        listaErrores(120).Descripcion = "117 - Expediente Gerencia es de distinto tipo."
        listaErrores(120).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(120, listaErrores(120).Descripcion, listaErrores(120).Nivel)

        listaErrores(121).Descripcion = "118 - Solar con elementos de construcción."
        listaErrores(121).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(121, listaErrores(121).Descripcion, listaErrores(121).Nivel)

        listaErrores(122).Descripcion = "119 - Numero de justificante incorrecto."
        listaErrores(122).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(122, listaErrores(122).Descripcion, listaErrores(122).Nivel)

        listaErrores(123).Descripcion = "120 - Datos de la Tasa de Inscripción incompletos."
        listaErrores(123).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(123, listaErrores(123).Descripcion, listaErrores(123).Nivel)

        ' The text asks for confirmation, but the level is serious. This method stores no separate
        ' flag for entries that need confirming.
        listaErrores(124).Descripcion = "121 - Número justificante duplicado. Debe ser confirmado"
        listaErrores(124).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(124, listaErrores(124).Descripcion, listaErrores(124).Nivel)

        ' Code 122, an assessment already in the database, is minor. Code 123 in the next slot,
        ' the same assessment with different data, is serious.
        listaErrores(125).Descripcion = "122 - Autoliquidación ya incluida en B. D."
        listaErrores(125).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(125, listaErrores(125).Descripcion, listaErrores(125).Nivel)

        listaErrores(126).Descripcion = "123 - Autoliquidación. ya existe con diferentes datos."
        listaErrores(126).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(126, listaErrores(126).Descripcion, listaErrores(126).Nivel)

        ' Slot 127 is the last literal index before the block addressed by a constant. The literal
        ' sequence resumes at 129, and no block in this method uses the literal 128.
        listaErrores(127).Descripcion = "124 - Fecha de ingreso tasa errónea."
        listaErrores(127).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(127, listaErrores(127).Descripcion, listaErrores(127).Nivel)

        ' This entry carries code 125 and sits between slots 127 and 129. It is addressed through
        ' OFS_MAXPATHNAME rather than a literal index, so changing that constant moves the entry.
        listaErrores(OFS_MAXPATHNAME).Descripcion = "125 - Cargo actualizado para padrón posterior."
        ' The same constant indexes all three statements of this block, so the list and the report
        ' stay aligned wherever it points, and any clash with another index overwrites that slot
        ' in both.
        listaErrores(OFS_MAXPATHNAME).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(OFS_MAXPATHNAME, listaErrores(OFS_MAXPATHNAME).Descripcion, listaErrores(OFS_MAXPATHNAME).Nivel)


        listaErrores(129).Descripcion = "126 - Cotit. actualizado para padrón posterior."
        listaErrores(129).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(129, listaErrores(129).Descripcion, listaErrores(129).Nivel)

        ' Same wording as code 107 in slot 110; only the level differs.
        listaErrores(130).Descripcion = "127 - Fecha de alteración anterior a B. Datos."
        listaErrores(130).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(130, listaErrores(130).Descripcion, listaErrores(130).Nivel)

        listaErrores(131).Descripcion = "128 - Entidad origen incorrecta para expediente."
        listaErrores(131).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(131, listaErrores(131).Descripcion, listaErrores(131).Nivel)

        listaErrores(132).Descripcion = "129 - Expediente C. Dominio para mas de un cargo."
        listaErrores(132).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(132, listaErrores(132).Descripcion, listaErrores(132).Nivel)

        ' Code 130 is the other limit on the alteration date: a date after today. Codes 107 and
        ' 127 cover a date earlier than the database.
        listaErrores(133).Descripcion = "130 - Fecha de alteración posterior a actual."
        listaErrores(133).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(133, listaErrores(133).Descripcion, listaErrores(133).Nivel)

        listaErrores(134).Descripcion = "131 - Código entidad bancaria no definido."
        listaErrores(134).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(134, listaErrores(134).Descripcion, listaErrores(134).Nivel)

        listaErrores(135).Descripcion = "132 - Indicador de construcción erróneo.."
        listaErrores(135).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(135, listaErrores(135).Descripcion, listaErrores(135).Nivel)

        listaErrores(136).Descripcion = "133 - La tasa no figura ingresada en caja."
        listaErrores(136).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(136, listaErrores(136).Descripcion, listaErrores(136).Nivel)

        listaErrores(137).Descripcion = "134 - No puede haber cotitulares sin sufijo."
        listaErrores(137).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(137, listaErrores(137).Descripcion, listaErrores(137).Nivel)

        ' The extra spaces after the dash are part of the stored text and reach the report
        ' unchanged.
        listaErrores(138).Descripcion = "135 -   Falta elemento de suelo de fachada."
        listaErrores(138).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(138, listaErrores(138).Descripcion, listaErrores(138).Nivel)

        listaErrores(139).Descripcion = "136 - Entidad generadora cinta no definida."
        listaErrores(139).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(139, listaErrores(139).Descripcion, listaErrores(139).Nivel)


        listaErrores(140).Descripcion = "137 - Entidad origen del expte. no definida."
        listaErrores(140).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(140, listaErrores(140).Descripcion, listaErrores(140).Nivel)

        listaErrores(141).Descripcion = "138 - Expediente no coincide y no es recalif."
        listaErrores(141).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(141, listaErrores(141).Descripcion, listaErrores(141).Nivel)

        listaErrores(142).Descripcion = "139 - El expediente ya esta cerrado."
        listaErrores(142).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(142, listaErrores(142).Descripcion, listaErrores(142).Nivel)

        listaErrores(143).Descripcion = "140 - El expediente corresponde a otro munic."
        listaErrores(143).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(143, listaErrores(143).Descripcion, listaErrores(143).Nivel)

        listaErrores(144).Descripcion = "141 - El expediente no corresponde a urbana."
        listaErrores(144).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(144, listaErrores(144).Descripcion, listaErrores(144).Nivel)

        ' Codes 142 and 143 are minor: a change of ownership that is already applied, and a base
        ' value the text asks the user to review.
        listaErrores(145).Descripcion = "142 - Cambio de dominio ya aplicado."
        listaErrores(145).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(145, listaErrores(145).Descripcion, listaErrores(145).Nivel)

        listaErrores(146).Descripcion = "143 - Valor Base por incr. med. Debe revisarlo."
        listaErrores(146).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(146, listaErrores(146).Descripcion, listaErrores(146).Nivel)

        ' Codes 144 to 148 concern planning modifications (modif. Planeamto.), and all five are
        ' serious.
        listaErrores(147).Descripcion = "144 - Forma de cálculo invalida para mod.plan."
        listaErrores(147).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(147, listaErrores(147).Descripcion, listaErrores(147).Nivel)

        listaErrores(148).Descripcion = "145 - Distintos tramos para modif. Planeamto."
        listaErrores(148).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(148, listaErrores(148).Descripcion, listaErrores(148).Nivel)

        listaErrores(149).Descripcion = "146 - Tipo expte. erróneo en modif. Planeamto."
        listaErrores(149).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(149, listaErrores(149).Descripcion, listaErrores(149).Nivel)

        listaErrores(150).Descripcion = "147 - Tipo ponen. errónea en modif. Planeamto."
        listaErrores(150).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(150, listaErrores(150).Descripcion, listaErrores(150).Nivel)

        listaErrores(151).Descripcion = "148 - Tipo movto. erroneo en modif. Planeamto."
        listaErrores(151).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(151, listaErrores(151).Descripcion, listaErrores(151).Nivel)

        ' Code 149 is minor even though its text reports a land value of zero, while code 007 at
        ' slot 11, a zero plot area, is serious.
        listaErrores(152).Descripcion = "149 - Tipo valor no cumplim. Valor suelo = 0."
        listaErrores(152).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(152, listaErrores(152).Descripcion, listaErrores(152).Nivel)

        listaErrores(153).Descripcion = "150 - Distrito municipal no cumplimentado ."
        listaErrores(153).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(153, listaErrores(153).Descripcion, listaErrores(153).Nivel)

        ' Code 151 compares plot area with the property. It is the land counterpart of 080 at slot
        ' 83, which does the same for built area, and both are serious.
        listaErrores(154).Descripcion = "151 - Sup. Solar distinta de finca"
        listaErrores(154).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(154, listaErrores(154).Descripcion, listaErrores(154).Nivel)

        listaErrores(155).Descripcion = "152 - Solar con unidades constructivas."
        listaErrores(155).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(155, listaErrores(155).Descripcion, listaErrores(155).Nivel)

        listaErrores(156).Descripcion = "153 - Declaración por PADECA y figura tasa."
        listaErrores(156).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(156, listaErrores(156).Descripcion, listaErrores(156).Nivel)

        ' Codes 154 and 155 cover a property or a file being handled by external users, and both
        ' are serious.
        listaErrores(157).Descripcion = "154 - Finca en proceso  por usuarios externoa."
        listaErrores(157).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(157, listaErrores(157).Descripcion, listaErrores(157).Nivel)

        listaErrores(158).Descripcion = "155 - Expediente en trámite usuarios externos."
        listaErrores(158).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(158, listaErrores(158).Descripcion, listaErrores(158).Nivel)

        ' The N and X characters are stored literally; this method substitutes no file number into
        ' them.
        listaErrores(159).Descripcion = "156 - Finca tratada en exp: NNNNNNNN . NN /NN  XXXX"
        listaErrores(159).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(159, listaErrores(159).Descripcion, listaErrores(159).Nivel)

        ' Codes 157 and 158 are minor: the notification municipality name or road name does not
        ' match its code.
        listaErrores(160).Descripcion = "157 - Nombre muni_not no corresponde al codigo."
        listaErrores(160).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(160, listaErrores(160).Descripcion, listaErrores(160).Nivel)

        listaErrores(161).Descripcion = "158 - Nombre via_not no corresponde al codigo."
        listaErrores(161).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(161, listaErrores(161).Descripcion, listaErrores(161).Nivel)

        listaErrores(162).Descripcion = "159 - Exp REUM y no rev. Solo carga en simul."
        listaErrores(162).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(162, listaErrores(162).Descripcion, listaErrores(162).Nivel)

        ' Code 160 repeats the wording of 156 at slot 159 with a shorter placeholder and no XXXX
        ' part, and it is minor where 156 is serious. Code 161 in the next slot, a property in
        ' several files, is serious.
        listaErrores(163).Descripcion = "160 - Finca tratada en exp: NNNNNN . NN / NN."
        listaErrores(163).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(163, listaErrores(163).Descripcion, listaErrores(163).Nivel)

        listaErrores(164).Descripcion = "161 - Finca tratada por varios expedientes."
        listaErrores(164).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(164, listaErrores(164).Descripcion, listaErrores(164).Nivel)

        ' Codes 162 and 163 are minor and cover a missing stair, floor and door for the tributary
        ' address and the notification address.
        listaErrores(165).Descripcion = "162 - Escalera, planta y puerta trib. No cumpl."
        listaErrores(165).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(165, listaErrores(165).Descripcion, listaErrores(165).Nivel)

        listaErrores(166).Descripcion = "163 - Escalera, planta y puerta noti. No cumpl."
        listaErrores(166).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(166, listaErrores(166).Descripcion, listaErrores(166).Nivel)

        ' Codes 164 and 165 both concern a consolidated CIF with a different holder, and both are
        ' serious.
        listaErrores(167).Descripcion = "164 - CIF consolidado en BDN y distinto TIT."
        listaErrores(167).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(167, listaErrores(167).Descripcion, listaErrores(167).Nivel)

        listaErrores(168).Descripcion = "165 - CIF consolidado con distinto titular."
        listaErrores(168).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(168, listaErrores(168).Descripcion, listaErrores(168).Nivel)

        listaErrores(169).Descripcion = "166 - Codigo uso err. Se cambiara en la carga"
        listaErrores(169).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(169, listaErrores(169).Descripcion, listaErrores(169).Nivel)

        listaErrores(170).Descripcion = "167 - No existe información de FXCU1"
        listaErrores(170).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(170, listaErrores(170).Descripcion, listaErrores(170).Nivel)

        listaErrores(171).Descripcion = "168 - Código postal notificación incorrecto"
        listaErrores(171).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(171, listaErrores(171).Descripcion, listaErrores(171).Nivel)

        ' Codes 169, 170, 171, 172 and 175 mention an external file or register, and all of them
        ' are serious.
        listaErrores(172).Descripcion = "169 - Expte. incompatible con reg. externo"
        listaErrores(172).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(172, listaErrores(172).Descripcion, listaErrores(172).Nivel)

        listaErrores(173).Descripcion = "170 - Origen exp. o entidad incomp. reg. ext."
        listaErrores(173).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(173, listaErrores(173).Descripcion, listaErrores(173).Nivel)

        listaErrores(174).Descripcion = "171 - Expte. ext. distintas características"
        listaErrores(174).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(174, listaErrores(174).Descripcion, listaErrores(174).Nivel)

        listaErrores(175).Descripcion = "172 - Expte. externo cerrado o no trasladado"
        listaErrores(175).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(175, listaErrores(175).Descripcion, listaErrores(175).Nivel)

        listaErrores(176).Descripcion = "173 - Registro de expediente. Movto. inválido"
        listaErrores(176).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(176, listaErrores(176).Descripcion, listaErrores(176).Nivel)

        listaErrores(177).Descripcion = "174 - No se han incluido las unidades urbanas"
        listaErrores(177).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(177, listaErrores(177).Descripcion, listaErrores(177).Nivel)

        listaErrores(178).Descripcion = "175 - Expediente externo ya incluido en B.D."
        listaErrores(178).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(178, listaErrores(178).Descripcion, listaErrores(178).Nivel)

        listaErrores(179).Descripcion = "176 - Tasa indebidamente ingresada/prescrita"
        listaErrores(179).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(179, listaErrores(179).Descripcion, listaErrores(179).Nivel)

        ' Code 177 is the highest numbered code, and every slot after it holds text with no code
        ' prefix.
        listaErrores(180).Descripcion = "177 - NIF ya existe en tits. No se actualiza"
        listaErrores(180).Nivel = LEVEL_ERROR.LEVEL_LEVE
        erroreshtml.setElemListaErrores(180, listaErrores(180).Descripcion, listaErrores(180).Nivel)

        ' Slot 181 has no numeric prefix either. It is serious, so the three uncoded slots at the
        ' end, 181, 182 and 183, each carry a different level.
        listaErrores(181).Descripcion = "La finca viene con tipo de movimiento ALTA y tiene referencia tipo Diseminado."
        listaErrores(181).Nivel = LEVEL_ERROR.LEVEL_GRAVE
        erroreshtml.setElemListaErrores(181, listaErrores(181).Descripcion, listaErrores(181).Nivel)

        ' Slots 182 and 183 carry no numeric code. Slot 182 is the only entry at notice level.
        listaErrores(182).Descripcion = "Tipología de construcción puede no corresponder con uso y destino o tipo de valor de suelo."
        listaErrores(182).Nivel = LEVEL_ERROR.LEVEL_AVISO
        erroreshtml.setElemListaErrores(182, listaErrores(182).Descripcion, listaErrores(182).Nivel)

        ' The path comes from Application.StartupPath at the moment this method runs and is fixed
        ' into the text then. The message therefore names the startup folder as it was when the
        ' catalogue was built.
        listaErrores(183).Descripcion = "La tabla TablaSigeca.mdb no se encuentra en la ruta " & Application.StartupPath & "."
        listaErrores(183).Nivel = LEVEL_ERROR.LEVEL_FATAL
        ' The report receives the string with the path already joined in, so the list and the
        ' report name the same folder.
        erroreshtml.setElemListaErrores(183, listaErrores(183).Descripcion, listaErrores(183).Nivel)

        ' Without this exit, a normal run would fall through into the handler and report an error.
        Exit Sub

' Reports the failure under this method's name and then ends the routine. Slots not yet reached
' keep whatever they held before.
ERROR_IniciaLog:
        ' The name comes from reflection at run time, so it resolves to IniciaLog and follows the
        ' method if it is renamed. Control then reaches End Sub and returns to the caller with no
        ' exception, so the caller cannot tell from the return alone that the catalogue is
        ' incomplete. An error raised inside ShowError is not caught here, because this handler is
        ' already active.
        ShowError(Reflection.MethodInfo.GetCurrentMethod.Name)


    End Sub

End Class
