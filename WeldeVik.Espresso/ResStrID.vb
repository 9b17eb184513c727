''' <summary>Ids of the export job's hidden strings (EspressoForm.QueryDataSetBuild); TermResolver gives their placeholders.</summary>
Friend Enum ResStrID
    espresso001 = 1
    espresso006 = 6
    espresso178 = 178
    espresso179 = 179
    espresso180 = 180
    espresso181 = 181
    espresso182 = 182
    espresso183 = 183
    espresso184 = 184
    espresso185 = 185
    espresso186 = 186
    espresso187 = 187
    espresso188 = 188
    espresso189 = 189
    espresso238 = 238
    espresso300 = 300
    espresso424 = 424
    espresso425 = 425
    espresso426 = 426
    espresso427 = 427
    espresso428 = 428
    espresso429 = 429
    espresso430 = 430
End Enum
