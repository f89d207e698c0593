' Reads, searches and copies binary model files laid out as RIFF chunk trees, reads scenery BGL
' files through their section tables, and supplies byte, string, hex and GUID conversions for the
' rest of the program. File reads and writes go through ReadBinaryFile and WriteBinaryFile,
' wrapped by ReadDataFile, WriteDataFile, GetMdlFile and SaveMdlFile, whose return codes the
' callers pass on. FindSectionInRIFF turns a four-character chunk ID into a path of parent IDs
' using per-format tables and GetSection, then walks the nested chunks; the Section* and
' CopySection helpers build on the offsets it returns. GetBglData and GetAirportData load a BGL,
' walk its section and subsection pointers, and hand each matching record to a caller delegate
' that shares three ByRef parameters with the caller. The constants give the record sizes and
' field offsets these walks rely on.
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Diagnostics.Debug
Imports Terrain_Sculptor.Files_General_IO

''' <summary>
''' Holds only constants and routines; there are no module-level variables, so each routine works
''' solely on the buffers, offsets and paths passed to it.
''' </summary>
Module Files_Binary

    ''' <summary>
    ''' BGL opcode numbers, mostly typed Short; the attached-object start and end pair is Integer,
    ''' and END is derived as START + 1 so the two stay adjacent.
    ''' </summary>
    Friend Const OPCODE_BGL_ANIMATE As Short = &HAD
    Friend Const OPCODE_BGL_ANIMATE_INDIRECT As Short = &HC3
    Friend Const OPCODE_BGL_SCENERY_OBJECT_ATTACHED_OBJECT_START As Integer = &H1000 '0x001000 Start of embedded 3D object For an imported Object
    Friend Const OPCODE_BGL_SCENERY_OBJECT_ATTACHED_OBJECT_END As Integer = OPCODE_BGL_SCENERY_OBJECT_ATTACHED_OBJECT_START + 1 '0x001001 End of embedded 3D object
    Friend Const OPCODE_BGL_BEGIN As Short = &HBC 'FS9: VISCALL4
    Friend Const OPCODE_BGL_CALL As Short = &H23
    Friend Const OPCODE_BGL_CALL32 As Short = &H8A
    Friend Const OPCODE_BGL_CONCAVE As Short = &H38
    Friend Const OPCODE_BGL_CRASH_START As Short = &H96
    Friend Const OPCODE_BGL_DEFRES As Short = &HE
    Friend Const OPCODE_BGL_DRAW_LINE_LIST As Short = &HBA
    Friend Const OPCODE_BGL_DRAW_POINT_LIST As Short = &HBB
    Friend Const OPCODE_BGL_DRAW_TRIANGLE_LIST As Short = &HB9
    Friend Const OPCODE_BGL_END As Short = &HBD
    Friend Const OPCODE_BGL_IFIN1 As Short = &H24
    Friend Const OPCODE_BGL_IFIN2 As Short = &H1C
    Friend Const OPCODE_BGL_IFINF1 As Short = &HB3
    Friend Const OPCODE_BGL_IFMSK As Short = &H39
    Friend Const OPCODE_BGL_IFSIZEV As Short = &H5F
    Friend Const OPCODE_BGL_INTERPOLATE As Short = &H9E
    Friend Const OPCODE_BGL_JUMP As Short = &HD
    Friend Const OPCODE_BGL_JUMP32 As Short = &H88
    Friend Const OPCODE_BGL_LCOLOR24 As Short = &H2E
    Friend Const OPCODE_BGL_LIGHT As Short = &HB2
    Friend Const OPCODE_BGL_LOW64K2VAR As Short = &H4E
    Friend Const OPCODE_BGL_MATERIAL_LIST As Short = &HB6
    Friend Const OPCODE_BGL_MODWORD As Short = &HC2
    Friend Const OPCODE_BGL_MOUSERECT_LIST As Short = &HBF
    Friend Const OPCODE_BGL_NOOP As Short = &H2
    Friend Const OPCODE_BGL_OVERRIDE As Short = &H9F
    Friend Const OPCODE_BGL_POINT_VICALL As Short = &H46
    Friend Const OPCODE_BGL_RESCALE As Short = &H83
    Friend Const OPCODE_BGL_RETURN As Short = &H22
    Friend Const OPCODE_BGL_SEPARATION_PLANE As Short = &H25
    Friend Const OPCODE_BGL_SET_MATERIAL As Short = &HB8
    Friend Const OPCODE_BGL_SET_MATERIAL_ANIMATE As Short = &HC1
    Friend Const OPCODE_BGL_SET_MATRIX_INDIRECT As Short = &HC4
    Friend Const OPCODE_BGL_SET_MOUSERECT As Short = &HC0
    Friend Const OPCODE_BGL_SETWRD As Short = &H26
    Friend Const OPCODE_BGL_SHADOW_VICALL As Short = &H41
    Friend Const OPCODE_BGL_SHADOW_VPOSITION As Short = &H40
    Friend Const OPCODE_BGL_SUPER_SCALE As Short = &H34
    Friend Const OPCODE_BGL_TAG As Short = &HB1 'MSFS 2004 specific 3D Model TAG record
    Friend Const OPCODE_BGL_TEXT_LIST As Short = &HB7
    Friend Const OPCODE_BGL_TEXT_SIZE As Short = &HB4
    Friend Const OPCODE_BGL_TRANSFORM_END As Short = &HAE
    Friend Const OPCODE_BGL_TRANSFORM_INDIRECT As Short = &HC6
    Friend Const OPCODE_BGL_TRANSFORM_MATRIX As Short = &HAF
    Friend Const OPCODE_BGL_VAR_BASE32 As Short = &H89
    Friend Const OPCODE_BGL_VERT_LIST As Short = &HB5 'opcode_Extended_BGL_Vertex_List
    Friend Const OPCODE_BGL_VPOSITION As Short = &H3A
    Friend Const OPCODE_BGL_VFILE_MARKER As Short = &H8E 'vFILE marker (not valid BGL opcode, runtime error)
    Friend Const OPCODE_BGL_VINSTANCE As Short = &H3B
    Friend Const OPCODE_BGL_VSCALE As Short = &H4C
    Friend Const OPCODE_BGL_ZBIAS As Short = &HAC

    Friend Const BGL_ERROR As String = "!*"

    'Binary Offsets
    Friend Const OFFSET_RADIUS_AC As Integer = &H1C
    ''' <summary>
    ''' Fixed byte offsets into compiled model data; the routines in this module do not read them.
    ''' </summary>
    Friend Const OFFSET_RADIUS_STATIC As Integer = &H20
    Friend Const PARBLOCK_LENGTH_OFFSET_AC As Integer = &H28 'Give offset of parmeter block length and modellib offset.

    Friend Const PRODUCT_CODE_OFFSET_AC As Integer = &H30

    'BglHeaders
    Friend Const SIZE_HDR_FS8 As Integer = &H20
    Friend Const SIZE_HDR_FS9 As Integer = &H20

    'BBox record
    Friend Const BBOX_REC_SIZE As Integer = &H18

    ''' <summary>
    ''' Byte offsets of six 4-byte fields inside a bounding-box record: minimum X, Y and Z, then
    ''' maximum X, Y and Z, which together fill BBOX_REC_SIZE (24 bytes).
    ''' </summary>
    Friend Const BBOX_Xmin As Integer = 0
    Friend Const BBOX_Ymin As Integer = 4
    Friend Const BBOX_Zmin As Integer = 8
    Friend Const BBOX_Xmax As Integer = 12
    Friend Const BBOX_Ymax As Integer = 16
    Friend Const BBOX_Zmax As Integer = 20

    'CRAS record
    Friend Const SIZE_MOUSERECT As Integer = &H2C

    'TRAN record
    Friend Const TRAN_REC_SIZE As Integer = &H40

    'MATE record
    Friend Const MATE_REC_SIZE_9 As Integer = &H44  'MSFS9: 68 -Salford vector model
    ''' <summary>
    ''' MATE record sizes differ by format: 68 bytes for the FS9 variant, 120 (&amp;H78) for FSX
    ''' MATE and 124 (&amp;H7C) for MAT3.
    ''' </summary>
    Friend Const MATE_REC_SIZE_X As Integer = &H78
    Friend Const MAT3_REC_SIZE As Integer = &H7C
    Friend Const MATE_REC_COUNT As Integer = 10

    Friend Const MATE_FLAGS As Integer = 0

    'DICT record
    Friend Const DICT_REC_SIZE As Integer = &H1C
    ''' <summary>
    ''' DICT entry layout: type at 0, offset at 4, length at 8 and a 16-byte GUID from 12, which
    ''' together fill the 28-byte DICT_REC_SIZE.
    ''' </summary>
    Friend Const DICT_TYPE As Integer = 0
    Friend Const DICT_OFFSET As Integer = &H4
    Friend Const DICT_LENGTH As Integer = &H8
    Friend Const DICT_GUID As Integer = &HC

    Friend Const TANS_REC_SIZE As Integer = &H18

    'VERT record
    Friend Const VERT_REC_SIZE As Integer = &H20
    ''' <summary>
    ''' Eight consecutive 4-byte fields (position, normal, then texture U and V) fill the 32-byte
    ''' VERT_REC_SIZE, so VERT_tV lands at 28.
    ''' </summary>
    Friend Const VERT_X As Integer = 0
    Friend Const VERT_Y As Integer = VERT_X + 4
    Friend Const VERT_Z As Integer = VERT_Y + 4
    Friend Const VERT_nX As Integer = VERT_Z + 4
    Friend Const VERT_nY As Integer = VERT_nX + 4
    Friend Const VERT_nZ As Integer = VERT_nY + 4
    Friend Const VERT_tU As Integer = VERT_nZ + 4
    Friend Const VERT_tV As Integer = VERT_tU + 4

    Friend Const VERT_COUNT As Integer = 10

    'TEXT record
    Friend Const TEXT_REC_SIZE_9 As Integer = &H50
    ''' <summary>
    ''' TEXT records are 80 bytes (&amp;H50) in FS9 and 64 bytes (&amp;H40) in FSX/P3D;
    ''' GetMdlTextures steps through the chunk by these sizes.
    ''' </summary>
    Friend Const TEXT_REC_SIZE_X As Integer = &H40

    Friend Const TEXT_CATEGORY As Integer = 0
    Friend Const TEXT_CAT_AIRCRAFT As Integer = &H1
    Friend Const TEXT_CAT_BUILDING As Integer = &H6
    Friend Const TEXT_CAT_DAMAGE As Integer = &H8

    ''' <summary>
    ''' These category flags sit in the high byte of the field, and TEXT_CAT2_FF00 masks that whole
    ''' byte.
    ''' </summary>
    Friend Const TEXT_CAT2_NIGHT As Integer = &H100S
    Friend Const TEXT_CAT2_REFLECT As Integer = &H200S
    Friend Const TEXT_CAT2_LIGHTMAP As Integer = TEXT_CAT2_REFLECT Or TEXT_CAT2_NIGHT    '= =0x300
    Friend Const TEXT_CAT2_LIGHTMAP_A As Integer = &H400
    Friend Const TEXT_CAT2_FF00 As Integer = &HFF00

    Friend Const TEXT_CAT_NONE As Integer = &H0

    ''' <summary>
    ''' FSX texture kinds are negative, so they never coincide with the non-negative FS9 category
    ''' values above.
    ''' </summary>
    Friend Const TEXT_CATX_DIFFUSE As Integer = -1
    Friend Const TEXT_CATX_DETAIL As Integer = -2
    Friend Const TEXT_CATX_BUMPMAP As Integer = -3
    Friend Const TEXT_CATX_SPECULAR As Integer = -4
    Friend Const TEXT_CATX_EMISSIVE As Integer = -5
    Friend Const TEXT_CATX_REFLECTION As Integer = -6
    Friend Const TEXT_CATX_RAMP As Integer = -7

    ''' <summary>
    ''' Field offsets within an FS9 TEXT record; the name is TEXT_NAME_SIZE (64) bytes from offset
    ''' 16, and GetMdlTextures reads it relative to each record position it visits.
    ''' </summary>
    Friend Const TEXT_FALLBACK As Integer = 4
    Friend Const TEXT_ALPHA As Integer = 7
    Friend Const TEXT_USE As Integer = 8 '-? Name may differ from actual purpose.  4 bytes
    Friend Const TEXT_SIZE As Integer = 12

    Friend Const TEXT_NAME_9 As Integer = 16
    Friend Const TEXT_NAME_X As Integer = 16
    Friend Const TEXT_NAME_SIZE As Integer = 64

    Friend Const TEXT_COUNT As Integer = 10

    ''' <summary>
    ''' Start of the FS9 texture walk in GetMdlTextures, counted from the TEXT chunk header.
    ''' </summary>
    Friend Const TEXT_OFFSET_TEXTURES As Integer = 16

    Friend Const TEXTURE_EXT_EMISSIVE As String = "_LM"
    Friend Const TEXTURE_EXT_DETAIL As String = "_Detail"
    Friend Const TEXTURE_EXT_BUMP As String = "_Bump"
    Friend Const TEXTURE_EXT_SPECULAR As String = "_Specular"
    Friend Const TEXTURE_EXT_REFLECT As String = "_Reflect"
    Friend Const TEXTURE_EXT_FRESNEL As String = "_Ramp"

    'ANIC record
    Friend Const ANIC_REC_SIZE As Integer = &H6
    ''' <summary>
    ''' An ANIC record is 6 bytes, with two 2-byte TRAN references at offsets 2 and 4.
    ''' </summary>
    Friend Const ANIC_TRAN_IN As Integer = &H2
    Friend Const ANIC_TRAN_OUT As Integer = &H4

    'SCEN record
    Friend Const SCEN_NUMRECS As Integer = 0
    ''' <summary>
    ''' FS9 SCEN layout: a record count at 0 and a length at 2 at the chunk level, then 12-byte
    ''' records with the child at 2, the peer at 4 and the ANIC size and offset at 6 and 8.
    ''' </summary>
    Friend Const SCEN_LENGTH As Integer = 2
    Friend Const SCEN_REC_NO As Integer = 0
    Friend Const SCEN_REC_SIZE As Integer = &HC
    Friend Const SCEN_CHILD As Integer = &H2
    Friend Const SCEN_PEER As Integer = &H4

    Friend Const SCEN_ANIC_SIZE As Integer = &H6
    Friend Const SCEN_ANIC_OFFSET As Integer = &H8

    ''' <summary>
    ''' FSX SCEN records are only 8 bytes: child at 0, peer at 2 and the AMAP reference at 4.
    ''' </summary>
    Friend Const SCEN_REC_SIZE_X As Integer = 8
    Friend Const SCEN_CHILD_X As Integer = 0
    Friend Const SCEN_PEER_X As Integer = 2
    Friend Const SCEN_AMAP_OFFSET_X As Integer = 4
    Friend Const SCEN_AMAP_X As Integer = 4
    Friend Const SCEN_UNKN_X As Integer = 6

    'AMAP record
    Friend Const AMAP_REC_SIZE As Integer = 8
    Friend Const AMAP_UNKNOWN As Integer = 0
    ''' <summary>
    ''' AMAP records are 8 bytes, with the TRAN reference at 4.
    ''' </summary>
    Friend Const AMAP_TRAN As Integer = 4

    'INDE record
    Friend Const INDE_REC_SIZE As Integer = &H2
    'IND3 record
    Friend Const IND3_REC_SIZE As Integer = &H4

    'List commands
    Friend Const SGAL_REC_SIZE As Integer = &H2
    Friend Const SGVL_REC_SIZE As Integer = &H2
    Friend Const SGJC_REC_SIZE As Integer = &H2
    Friend Const SGBR_REC_SIZE As Integer = &H2

    'PART record
    Friend Const PART_REC_SIZE As Integer = &H24

    ''' <summary>
    ''' A PART record has nine 4-byte fields, from the type at 0 to PART_MOUSE at &amp;H20,
    ''' totalling &amp;H24 (36) bytes.
    ''' </summary>
    Friend Const PART_TYPE As Integer = 0
    Friend Const PART_SCEN As Integer = 4
    Friend Const PART_MATE As Integer = &H8
    Friend Const PART_VERB As Integer = &HC
    Friend Const PART_VERT As Integer = &H10
    Friend Const PART_COUNT_VERT As Integer = &H14
    Friend Const PART_INDE As Integer = &H18
    Friend Const PART_COUNT_INDE As Integer = &H1C
    Friend Const PART_MOUSE As Integer = &H20

    ''' <summary>
    ''' Values of the PART_TYPE field: 1 for a list, 2 for a fan, 3 for a strip.
    ''' </summary>
    Friend Const PART_TYPE_LIST As Integer = 1
    Friend Const PART_TYPE_FAN As Integer = 2
    Friend Const PART_TYPE_STRIP As Integer = 3

    'LODE record
    Friend Const LODE_LENGTH As Integer = &H4
    Friend Const LODE_LOD As Integer = 0

    'XANI record
    Friend Const XANI_GUID As Integer = 0
    ''' <summary>
    ''' XANI layout: 16-byte GUID at 0, length at &amp;H10, type at &amp;H14 and parameters from
    ''' &amp;H24.
    ''' </summary>
    Friend Const XANI_LENGTH As Integer = &H10
    Friend Const XANI_TYPE As Integer = &H14
    Friend Const XANI_PARAM As Integer = &H24

    'XANS record
    Friend Const XANS_TYPE As Integer = 0
    Friend Const XANS_ID As Integer = &H4
    Friend Const XANS_LENGTH As Integer = &H8

    ''' <summary>
    ''' FSX XANS type codes; the FS9 ANIM_ codes below use different numbers for the same purpose.
    ''' </summary>
    Friend Const XANS_TYPE_TRANSLATE As Integer = &H2
    Friend Const XANS_TYPE_ROTATE As Integer = &H0
    Friend Const XANS_REC_SIZE As Integer = &HC
    'XANS FS9 (different than FSX)
    Friend Const ANIM_TRANS As Short = 1
    Friend Const ANIM_QUAT As Short = 3

    'XANK record
    Friend Const XANK_TYPE As Integer = &H0
    ''' <summary>
    ''' XANK key layout: 1-byte type at 0, 4-byte time at 1 and data from 5, so its fields are not
    ''' 4-byte aligned.
    ''' </summary>
    Friend Const XANK_TIME As Integer = &H1
    Friend Const XANK_DATA As Integer = &H5

    'FSX XANK
    Friend Const XANK_TYPE_TRANSLATE As Integer = 3
    Friend Const XANK_TYPE_ROTATE As Integer = 4

    'PLAT record
    Friend Const PLAT_SURFACE As Integer = &H0
    Friend Const PLAT_SCEN As Integer = &H4
    Friend Const PLAT_VERT_COUNT As Integer = &H8

    'FS9 surface types (see OpcodeEnum.h - surface enumerations)
    Friend Const PLAT_SURFACE_CONCRETE As Integer = &H0
    ''' <summary>
    ''' Surface codes run consecutively from 0 (PLAT_SURFACE_CONCRETE) to &amp;H18.
    ''' </summary>
    Friend Const PLAT_SURFACE_GRASS As Integer = &H1
    Friend Const PLAT_SURFACE_WATER As Integer = &H2
    Friend Const PLAT_SURFACE_GRASS_BUMPY As Integer = &H3
    Friend Const PLAT_SURFACE_ASPHALT As Integer = &H4
    Friend Const PLAT_SURFACE_SHORT_GRASS As Integer = &H5
    Friend Const PLAT_SURFACE_LONG_GRASS As Integer = &H6
    Friend Const PLAT_SURFACE_HARD_TURF As Integer = &H7
    Friend Const PLAT_SURFACE_SNOW As Integer = &H8
    Friend Const PLAT_SURFACE_ICE As Integer = &H9
    Friend Const PLAT_SURFACE_URBAN As Integer = &HA
    Friend Const PLAT_SURFACE_FOREST As Integer = &HB
    Friend Const PLAT_SURFACE_DIRT As Integer = &HC
    Friend Const PLAT_SURFACE_CORAL As Integer = &HD
    Friend Const PLAT_SURFACE_GRAVEL As Integer = &HE
    Friend Const PLAT_SURFACE_OIL_TREATED As Integer = &HF
    Friend Const PLAT_SURFACE_STEEL_MATS As Integer = &H10
    Friend Const PLAT_SURFACE_BITUMINUS As Integer = &H11
    Friend Const PLAT_SURFACE_BRICK As Integer = &H12
    Friend Const PLAT_SURFACE_MACADAM As Integer = &H13
    Friend Const PLAT_SURFACE_PLANKS As Integer = &H14
    Friend Const PLAT_SURFACE_SAND As Integer = &H15
    Friend Const PLAT_SURFACE_SHALE As Integer = &H16
    Friend Const PLAT_SURFACE_TARMAC As Integer = &H17
    Friend Const PLAT_SURFACE_WRIGHT_FLYER_TRACK As Integer = &H18

    'REFP record
    Friend Const REFP_SCEN As Integer = &H0
    Friend Const REFP_NAME_LENGTH As Integer = &H4
    Friend Const REFP_NAME As Integer = &H8

    'ATTA record
    Friend Const ATTA_QTY As Integer = &H8 'MSFS9: &H8 'Number of records at start of ATTA_DATA
    ''' <summary>
    ''' In FS9 an ATTA list starts at &amp;HC, after a count at &amp;H8; in FSX it starts at
    ''' &amp;H8. Each 4-byte entry holds a 2-byte SCEN index at 0 and a name offset at 2.
    ''' </summary>
    Friend Const ATTA_START As Integer = &HC
    Friend Const ATTA_START_X As Integer = &H8

    Friend Const ATTA_SCEN As Integer = &H0
    Friend Const ATTA_OFFSET_NAME As Integer = &H2
    Friend Const ATTA_RECSIZE As Integer = &H4

    'ATTO record
    Friend Const ATTO_UNKNOWN As Integer = &H0
    Friend Const ATTO_START As Integer = &H8
    ''' <summary>
    ''' Attached-object marker; ATTO_ATTACHED_OBJECT_END below is this value plus one (&amp;H41001).
    ''' </summary>
    Friend Const ATTO_ATTACHED_OBJECT_START As Integer = &H41000
    'ATTO data
    Friend Const ATTO_TYPE As Integer = &H0
    ''' <summary>
    ''' Per-entry ATTO layout: type at 0, length at 2, name offset at 4 and type-specific data from
    ''' &amp;H18.
    ''' </summary>
    Friend Const ATTO_LENGTH As Integer = &H2
    Friend Const ATTO_OFFSET_NAME As Integer = &H4
    Friend Const ATTO_DATA As Integer = &H18

    'ATTO types
    Friend Const ATTO_TYPE_OBJECT As Short = &H2
    Friend Const ATTO_TYPE_EFFECT As Short = &H4
    'ATTO pmtr offsets
    'ATTO_TYPE_EFFECT:
    Friend Const ATTO_EFFECT_NAME As Short = ATTO_DATA 'effect name pmtr offset
    ''' <summary>
    ''' Effect parameters begin &amp;H50 bytes after the effect name, which puts them at &amp;H68.
    ''' </summary>
    Friend Const ATTO_EFFECT_PMTRS As Short = ATTO_EFFECT_NAME + &H50 'offset to start of first "effect Name|pmtr" pair
    'ATTO_TYPE_OBJECT
    Friend Const ATTO_OBJECT_GUID As Short = ATTO_DATA
    ''' <summary>
    ''' The object scale follows its 16-byte GUID, at &amp;H28.
    ''' </summary>
    Friend Const ATTO_OBJECT_SCALE As Short = ATTO_DATA + &H10

    Friend Const ATTO_ATTACHED_OBJECT_END As Integer = ATTO_ATTACHED_OBJECT_START + 1

    'BGL Header
    Friend Const BGLHEADER_SIZE As Integer = &H38
    ''' <summary>
    ''' The BGL header is 56 (&amp;H38) bytes and holds the section-pointer count as a 32-bit value
    ''' at &amp;H14; GetBglData and GetAirportData read the count there.
    ''' </summary>
    Friend Const BGLHEADER_QTY_SECTPTR As Integer = &H14
    ''' <summary>
    ''' The section pointer table starts right after the header, with one 20-byte entry per section:
    ''' ID at 0, subsection count at 8, subsection-pointer offset at 12 and, as read below, their
    ''' total byte size at 16.
    ''' </summary>
    Friend Const SECTPTR_OFFSET As Integer = &H38
    Friend Const SECTPTR_ID As Integer = 0
    Friend Const SECTPTR_SIZE As Integer = &H14 '20
    Friend Const SECTPTR_OFFSET_SUBSECTPTRS As Integer = 12
    Friend Const SECTPTR_QTY_SUBSECT As Integer = 8
    Friend Const SECT_SIZE_SUBSECTPTR As Integer = &H10 '16

    Friend Const SUBSECT_HDR_SIZE As Integer = &H10
    Friend Const SUBSECT_HDR_QTY As Integer = 4
    Friend Const SUBSECT_HDR_OFFSET As Integer = 8
    Friend Const SUBSECT_HDR_SUBSECT_SIZE As Integer = 12

    ''' <summary>
    ''' Subsection pointers are 16 bytes each: record count at 4, data offset at 8 and data size at
    ''' 12.
    ''' </summary>
    Friend Const SUBSECT_OFFSET_SECT As Integer = 8
    Friend Const SUBSECT_SIZE As Integer = 12
    Friend Const SUBSECT_QTY_REC As Integer = 4

    'Sector Pointer IDs
    Friend Const SECTPTR_ID_AIRPORT As Integer = 3

    ''' <summary>
    ''' Airport section IDs for each simulator; AIRPORT_ICAO is the offset of the encoded ICAO
    ''' inside an airport record, which GetAirportData divides by 32 before comparing.
    ''' </summary>
    Friend Const AIRPORT_ID_FS9 As Integer = 3
    Friend Const AIRPORT_ID_FSX As Integer = &H3C
    Friend Const AIRPORT_ID_PV3 As Integer = 0
    Friend Const AIRPORT_ICAO As Integer = &H28

    Friend Const ICAOCODE_MULT As Integer = &H26 '38 (english chars)
    Friend Const AIRPORT_SIZE_REC As Integer = 2

    Friend Const SECTPTR_ID_SCENERY As Integer = &H25

    Friend Const LIBRARYOBJECT_ID_FS9 As Integer = 2
    Friend Const LIBRARYOBJECT_ID_FSX As Integer = 11
    Friend Const LIBRARYOBJECT_ID_P3D As Integer = 0
    Friend Const LIBRARYOBJECT_SIZE As Integer = 2

    Friend Const SECTPTR_ID_MDLDATA As Integer = &H2B

    ''' <summary>
    ''' MDLDATA records are 24 bytes: a 16-byte GUID, then the model data offset at &amp;H10 and its
    ''' length at &amp;H14. GetBglData advances its per-record offset by MDLDATA_SIZE.
    ''' </summary>
    Friend Const MDLDATA_GUID As Integer = 0
    Friend Const MDLDATA_OFFSET As Integer = &H10
    Friend Const MDLDATA_FILELEN As Integer = &H14
    Friend Const MDLDATA_SIZE As Integer = &H18

    Friend Const SECTPTR_ID_VORILS As Integer = &H13
    Friend Const SECTPTR_ID_NDB As Integer = &H17
    Friend Const SECTPTR_ID_MARKER As Integer = &H18
    Friend Const SECTPTR_ID_BOUNDARY As Integer = &H20
    Friend Const SECTPTR_ID_WAYPOINT As Integer = &H22
    Friend Const SECTPTR_ID_GEOPOL As Integer = &H23
    Friend Const SECTPTR_ID_NAMES As Integer = &H27

    ''' <summary>
    ''' Searches the RIFF at iOffset_RIFF for the first chunk with this four-character ID, with no
    ''' restriction on which parent holds it.
    ''' </summary>
    Function FindSectionInRIFF(ByRef data() As Byte, ByVal iOffset_RIFF As Integer, ByVal sLookFor As String) As Integer
        Return FindSectionInRIFF(data, iOffset_RIFF, sLookFor, "")
    End Function

    ''' <summary>
    ''' Same search, limited by sInSection, the parent prefix a table entry must have; for example
    ''' "SHAM" picks the MATE under SHAM instead of the one directly under MDLD.
    ''' </summary>
    Function FindSectionInRIFF(ByRef data() As Byte, ByVal iOffset_RIFF As Integer, ByVal sLookFor As String, ByVal sInSection As String) As Integer
        Return FindSectionInRIFF(data, iOffset_RIFF, sLookFor, sInSection, 1)
    End Function

    ''' <summary>
    ''' Returns the offset of the header (ID, then 32-bit little-endian size) of the nInstance-th
    ''' matching chunk, or -1. It first builds the path of parent IDs from the tables below, then
    ''' walks the chunks, skipping siblings and descending into each parent on the path in turn.
    ''' </summary>
    Function FindSectionInRIFF(ByRef data() As Byte, ByVal iOffset_RIFF As Integer, ByVal sLookFor As String, ByVal sInSection As String, ByVal nInstance As Integer) As Integer
        ' Each table is one nesting level. The MDL8 and top-level tables list bare IDs, while an
        ' entry "PPPP_CCCC" says chunk CCCC lives inside chunk PPPP.
        Dim SectionsA() As String = New String() {"MDLH", "DICT", "BGL "}
        Dim StochModels() As String = New String() {"MDLH", "DICT", "ISFT", "BBOX", "CRAS", "EXTE", "SHAD"}
        ' Entries are nine characters: parent, underscore, child. In GetSection, Substring(0, 4)
        ' therefore yields the parent and EndsWith matches the child.
        Dim SectionsC() As String = New String() {"EXTE_TEXT", "EXTE_MATE", "EXTE_VERT", "EXTE_BGL ", "EXTE_TRAN", _
                                                  "EXTE_SCEN", "EXTE_ANIP", "EXTE_ANIC", "EXTE_ATTA", "EXTE_ATTO", _
                                                  "EXTE_PLAT", "SHAD_MATE", "SHAD_VERT", "SHAD_BGL ", "SHAD_TRAN", _
                                                  "SHAD_ANIP", "SHAD_ANIC", "SHAD_SCEN"}

        Dim StochParent() As String = New String() {"MDLH", "MDLG", "MDLN", "SMAP", "PARA", "RADI", "BBOX", "CRAS", "MDLD"}
        Dim DataCodesB() As String = New String() {"MDLD_TEXT", "MDLD_MATE", "MDLD_INDE", "MDLD_VERB", "MDLD_TRAN", _
                                                   "MDLD_AMAP", "MDLD_SCEN", "MDLD_SGAL", "MDLD_SGVL", "MDLD_SGJC", _
                                                   "MDLD_SGBR", "MDLD_VISL", "MDLD_LODT", "MDLD_ANIB", "MDLD_PLAL", _
                                                   "MDLD_REFL", "MDLD_ATTO", "MDLD_SHAM", "MDLD_MAT3", "MDLD_IND3"}

        Dim DataCodesA() As String = New String() {"VERB_VERT", "VERB_TANS", "VERB_BMAP", "VERB_SKIN", "ANIB_RIFF", _
                                                   "LODT_LODE", "VISL_VISS", "VISL_VINS", "VISL_VISC", "VISL_VINC", _
                                                   "PLAL_PLAT", "REFL_REFP", "SHAM_MATE", "SHAM_INDE", "SHAM_VERB", _
                                                   "SHAM_LODT", "SHAM_TRAN", "SHAM_AMAP", "SHAM_SCEN", _
                                                   "SHAM_MAT3", "SHAM_IND3"}
        Dim DataCodesLODT() As String = New String() {"LODE_PART", "VISL_VISS", "VISL_VINS", "VISL_VISC", "VISL_VINC", "RIFF_XANH", "RIFF_XANL"}
        Dim DataCodesLODE() As String = New String() {"XANL_XANI"}
        Dim DataCodesXANL() As String = New String() {"XANI_XAPC", "XANI_XANS"}
        Dim DataCodesXAPC() As String = New String() {"XANS_XANK"}

        Dim iOffset As Integer
        Dim sSectionInstance As String
        Dim sFormatTag As String
        ' SectionParent(k) receives the chunk ID to match at nesting depth k, with index 0 the
        ' outermost chunk under the RIFF; an empty slot ends the path. The walk reads slot iParent
        ' + 1, so a trailing empty slot must remain after the deepest level used.
        Dim SectionParent() As String = New String(7) {"", "", "", "", "", "", "", ""}

        ' Rejects IDs that are not exactly four characters, offsets outside the buffer or without
        ' room for the 8-byte header, and positions whose ID is not RIFF (compared ignoring case).
        If sLookFor.Length <> 4 OrElse iOffset_RIFF < 0 OrElse iOffset_RIFF >= data.GetUpperBound(0) OrElse iOffset_RIFF > data.Length - 8 OrElse Not GetStringFromBytes(data, iOffset_RIFF, 4).Equals("RIFF", StringComparison.OrdinalIgnoreCase) Then
            Return -1
        End If
        ' The form type follows the RIFF ID and size at bytes 8 to 11 and selects which tables
        ' apply.
        sFormatTag = GetStringFromBytes(data, iOffset_RIFF + 8, 4)

        'Find parent of DataCode
        If sFormatTag.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Then 'FS2000/FS2002
            ' MDL8 IDs are top level only, so a hit sets SectionParent(0) to the ID itself.
            sSectionInstance = GetSection(SectionsA, SectionParent(0), "", sLookFor, sInSection)
        ElseIf sFormatTag.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then 'stoch. geometry
            ' MDL9 resolves two levels. For TEXT, SectionsC sets level 1 to TEXT and returns EXTE,
            ' and StochModels then matches EXTE at level 0, giving the path EXTE, TEXT.
            sSectionInstance = GetSection(SectionsC, SectionParent(1), "", sLookFor, sInSection)
            sSectionInstance = GetSection(StochModels, SectionParent(0), sSectionInstance, sLookFor, sInSection)
        Else 'FSX/P3D
            ' FSX/P3D chains six lookups from the deepest table outward, each passing the parent
            ' it found as sNextSection. For LODE the first three give "", LODT_LODE sets level 2,
            ' MDLD_LODT sets level 1 to LODT and StochParent sets level 0 to MDLD, so the path is
            ' MDLD, LODT, LODE.
            sSectionInstance = GetSection(DataCodesXANL, SectionParent(5), "", sLookFor, sInSection)
            sSectionInstance = GetSection(DataCodesLODE, SectionParent(4), sSectionInstance, sLookFor, sInSection)
            sSectionInstance = GetSection(DataCodesLODT, SectionParent(3), sSectionInstance, sLookFor, sInSection)
            sSectionInstance = GetSection(DataCodesA, SectionParent(2), sSectionInstance, sLookFor, sInSection)
            sSectionInstance = GetSection(DataCodesB, SectionParent(1), sSectionInstance, sLookFor, sInSection)
            sSectionInstance = GetSection(StochParent, SectionParent(0), sSectionInstance, sLookFor, sInSection)
        End If

        ' An empty top level means no table entry matched sLookFor under the sInSection filter, so
        ' no walk is made.
        If SectionParent(0) <> "" Then
            'Search for DataCode in section MDLD to end of RIFF
            Dim iOffset_End_RIFF As Integer = CInt(Math.Min(CLng(iOffset_RIFF) + System.BitConverter.ToInt32(data, iOffset_RIFF + 4), data.Length)) 'Points to one past end of RIFF.
            ' Child chunks begin after the 12-byte RIFF header of ID, size and form type.
            iOffset = iOffset_RIFF + 12 'Points to first DataCode
            Dim iParent As Integer = 0
            ' iOffset becomes -1 when NextSectionOffset meets a negative size, which ends the
            ' walk; iOffset_End_RIFF bounds the data of the current parent.
            Do While iOffset < iOffset_End_RIFF AndAlso iOffset > 0
                ' Stops before reading a header that would run past the buffer, since the ID and
                ' size need 8 bytes.
                If iOffset > data.Length - 8 Then
                    iOffset = -1
                    Exit Do
                End If
                sSectionInstance = GetStringFromBytes(data, iOffset, 4)
                ' Chunk IDs are compared case-sensitively here, unlike the RIFF and form-type
                ' checks above.
                If sSectionInstance.Equals(SectionParent(iParent)) Then
                    If sSectionInstance = sLookFor Then
                        ' nInstance counts hits at the final level only; with nInstance = 2 the
                        ' first hit is skipped and the walk continues with its next sibling.
                        If nInstance = 1 Then
                            Exit Do
                        Else
                            nInstance -= 1
                            iOffset = NextSectionOffset(data, iOffset)
                        End If
                    ElseIf SectionParent(iParent + 1) <> "" Then 'More parents to search
                        ' Descends into a parent on the path: past its 8-byte header, with the
                        ' bound reset to that parent's last data byte. A parent at 200 with size
                        ' 40 gives children from 208 and a bound of 247.
                        iOffset += 8
                        iOffset_End_RIFF = CInt(Math.Min(CLng(iOffset) + System.BitConverter.ToInt32(data, iOffset - 4) - 1, data.Length))
                        iParent += 1
                    Else 'Find triggers finding last instance of sSectionInstance in MDLD.
                        ' A parent on the path matched but no deeper level is listed; zeroing the
                        ' bound makes the check below return -1.
                        iOffset_End_RIFF = 0
                        Exit Do
                    End If
                Else
                    ' Not on the path, so the whole sibling, header plus data, is skipped.
                    iOffset = NextSectionOffset(data, iOffset)
                End If
            Loop
            ' A walk that ended past the current bound or failed returns -1, so running off the
            ' last sibling without a hit does too.
            If iOffset > iOffset_End_RIFF Or iOffset < 0 Then
                iOffset = -1
            End If
        Else
            iOffset = -1
        End If
        Return iOffset
    End Function

    ''' <summary>
    ''' Offset of the next sibling: 8 header bytes plus the stored data size, so a chunk at 100 with
    ''' size 24 gives 132. Long arithmetic caps the sum at Integer.MaxValue instead of overflowing,
    ''' and a negative size gives -1.
    ''' </summary>
    Private Function NextSectionOffset(ByRef data() As Byte, ByVal iOffset As Integer) As Integer
        Dim nSize As Integer = System.BitConverter.ToInt32(data, iOffset + 4)
        If nSize < 0 Then Return -1
        Return CInt(Math.Min(CLng(iOffset) + nSize + 8, Integer.MaxValue))
    End Function

    ''' <summary>
    ''' Scans one table level for the earliest entry whose child equals sLookfor (with a parent
    ''' starting with sInSection when that is given) or whose child equals sNextSection from the
    ''' deeper level. On a hit it stores that child in the caller's SectionParent slot and returns
    ''' the parent; with no hit the slot is left untouched and "" is returned.
    ''' </summary>
    Private Function GetSection(ByRef aSections() As String, ByRef sSection As String, _
                                ByVal sNextSection As String, ByVal sLookfor As String, ByVal sInSection As String) As String
        Dim sSectionInstance As String = ""
        Dim iSect As Integer
        'Find parent of Datacode
        For iSect = 0 To aSections.GetUpperBound(0)
            ' Within one entry the sLookfor test runs first, so an entry that lists the target
            ' directly takes precedence over one that only continues the chain from below.
            If aSections(iSect).EndsWith(sLookfor) And (sInSection = "" Or aSections(iSect).StartsWith(sInSection)) Then
                sSection = sLookfor
                sSectionInstance = aSections(iSect).Substring(0, 4)
                Exit For
            ElseIf sNextSection <> "" And aSections(iSect).EndsWith(sNextSection) Then
                sSection = sNextSection
                sSectionInstance = aSections(iSect).Substring(0, 4)
                Exit For
            End If
        Next
        Return sSectionInstance
    End Function

    ''' <summary>
    ''' Total chunk length, including its 8-byte header, with the size read as unsigned. A negative
    ''' offset skips the Return, so the result is 0; a size above Integer.MaxValue - 8 makes CInt
    ''' throw OverflowException.
    ''' </summary>
    Function SectionLength(ByRef data() As Byte, ByVal iOffset As Integer) As Integer
        If iOffset >= 0 Then
            Return CInt(System.BitConverter.ToUInt32(data, iOffset + 4) + 8)
        End If
    End Function

    ''' <summary>
    ''' Data size only, excluding the header, read as signed; a negative offset gives 0.
    ''' </summary>
    Function SectionDataSize(ByRef data() As Byte, ByVal iOffset As Integer) As Integer
        If iOffset >= 0 Then
            Return System.BitConverter.ToInt32(data, iOffset + 4)
        End If
    End Function

    ''' <summary>
    ''' Index of the chunk's last byte, inclusive: a chunk at 100 with size 20 ends at 127. A
    ''' negative offset gives -1, the same value FindSectionInRIFF uses for not found.
    ''' </summary>
    Function SectionEnd(ByRef data() As Byte, ByVal iOffset As Integer) As Integer
        If iOffset >= 0 Then
            Return iOffset + SectionLength(data, iOffset) - 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Finds the first chunk named sName in the RIFF at offset 0 and appends it to data_Dest at
    ''' iOffset_Dest. A hit at 0 would be the RIFF itself, so only positive offsets count.
    ''' </summary>
    Function CopySection(ByRef data_Source() As Byte, ByRef data_Dest() As Byte, ByVal sName As String, ByRef iOffset_Dest As Integer) As Boolean
        Dim iOffset_Sou As Integer = FindSectionInRIFF(data_Source, 0, sName)
        If iOffset_Sou > 0 Then
            Return CopySection(data_Source, data_Dest, iOffset_Sou, iOffset_Dest)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Copies one whole chunk, header included. iOffset_Dest goes ByRef through CopyBytes, which
    ''' leaves it just past the copied bytes, so repeated calls append chunks back to back.
    ''' </summary>
    Function CopySection(ByRef data_Source() As Byte, ByRef data_Dest() As Byte, ByVal iOffset_Source As Integer, ByRef iOffset_Dest As Integer) As Boolean
        Dim iBytesToRead As Integer
        If iOffset_Source <= data_Source.GetUpperBound(0) Then
            iBytesToRead = SectionLength(data_Source, iOffset_Source)
            ' Grows the destination first, keeping its bytes, so CopyBytes never has to resize;
            ' the new upper bound leaves one spare byte.
            If data_Dest.GetUpperBound(0) < iOffset_Dest + iBytesToRead - 1 Then
                ReDim Preserve data_Dest(iOffset_Dest + iBytesToRead)
            End If
            CopyBytes(data_Source, data_Dest, iOffset_Source, iOffset_Dest, iBytesToRead)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' As the sName overload, but restricted to chunks under the sSection parent.
    ''' </summary>
    Function CopySection(ByRef data_Source() As Byte, ByRef data_Dest() As Byte, ByVal sName As String, ByVal sSection As String, ByRef iOffset_Dest As Integer) As Boolean
        Dim iOffset_Source As Integer = FindSectionInRIFF(data_Source, 0, sName, sSection)
        If iOffset_Source > 0 Then
            Return CopySection(data_Source, data_Dest, iOffset_Source, iOffset_Dest)
        Else
            ' On a miss with a destination offset of 0, data_Dest is also reset to an empty array;
            ' with a nonzero offset it is left as it was.
            If iOffset_Dest = 0 Then
                ReDim data_Dest(-1)
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps the RIFF form type at bytes 8 to 11 to a label: MDL8 and MDL9 give "FS9", MDLX gives
    ''' "FSX", PV20 gives "P3D", and anything else gives "".
    ''' </summary>
    Friend Function ModelVersion(ByRef data() As Byte) As String

        Dim sFSVer As String = "" 'Format "MDLH"
        Dim sFSVerText As String = ""

        ' Needs at least 13 bytes; shorter buffers keep the empty tag and so return "".
        If data.GetUpperBound(0) > 11 Then sFSVer = GetStringFromBytes(data, 8, 4)

        If sFSVer.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Or sFSVer.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then
            sFSVerText = "FS9"
        ElseIf sFSVer.Equals("MDLX", StringComparison.OrdinalIgnoreCase) Then 'FSX
            sFSVerText = "FSX"
        ElseIf sFSVer.Equals("PV20", StringComparison.OrdinalIgnoreCase) Then 'P3D
            sFSVerText = "P3D"
        Else
            sFSVerText = ""
        End If
        Return sFSVerText
    End Function

    ''' <summary>
    ''' Same mapping as ModelVersion, but to the FSVER_ constants. There is no length check: for
    ''' short buffers GetStringFromBytes returns a shorter or empty string, which falls through to
    ''' FSVER_NONE.
    ''' </summary>
    Function GetMdlFSVer(ByRef data() As Byte) As Integer
        Dim fFSVer As Integer = FSVER_NONE
        Dim sFSText As String = GetStringFromBytes(data, 8, 4)
        If sFSText.Equals("MDL8", StringComparison.OrdinalIgnoreCase) Or sFSText.Equals("MDL9", StringComparison.OrdinalIgnoreCase) Then
            fFSVer = FSVER_FS9
        ElseIf sFSText.Equals("MDLX", StringComparison.OrdinalIgnoreCase) Then 'FSX
            fFSVer = FSVER_FSX
        ElseIf sFSText.Equals("PV20", StringComparison.OrdinalIgnoreCase) Then 'P3D
            fFSVer = FSVER_P3D
        Else
            fFSVer = FSVER_NONE
        End If
        Return fFSVer
    End Function

    ''' <summary>
    ''' Returns the zero-terminated text at the start of the MDLN chunk's data, 8 bytes past its
    ''' header, or "" when there is no MDLN chunk. With nChr = -1, GetStringFromBytes never counts
    ''' down to 0, so only the terminator or the buffer end limits the length.
    ''' </summary>
    Function GetMdlName(ByRef data_mdl() As Byte) As String
        Dim iChr As Integer
        Dim sName As String = ""
        iChr = FindSectionInRIFF(data_mdl, 0, "MDLN")
        If iChr > 0 Then
            sName = GetStringFromBytes(data_mdl, iChr + 8, -1)
        End If
        Return sName
    End Function

    ''' <summary>
    ''' Appends one trimmed name per TEXT record to listtextures, which must already exist, blank
    ''' names included; the record layout and stride depend on fFSVer.
    ''' </summary>
    Sub GetMdlTextures(ByVal data_mdl() As Byte, ByVal fFSVer As Integer, ByRef listtextures As List(Of String))
        Dim iTextSection As Integer
        Dim iChr As Integer
        Dim sName As String
        Dim iChr_End As Integer

        iTextSection = FindSectionInRIFF(data_mdl, 0, "TEXT")
        If iTextSection > 0 Then
            If fFSVer = FSVER_FS9 Then
                ' The FS9 walk starts at iTextSection + 16, reads each name 16 bytes further in
                ' and steps 80 bytes. A size field of 160 gives a bound of iTextSection + 159, so
                ' names are read at +32 and +112 and the loop stops at +176.
                iChr = iTextSection + TEXT_OFFSET_TEXTURES
                iChr_End = CInt(Math.Min(CLng(iTextSection) + System.BitConverter.ToInt32(data_mdl, iTextSection + 4) - 1, data_mdl.Length - 1)) 'BitConverter.ToInt32 accesses little endian values (LSB to MSB)
                Do While iChr <= iChr_End
                    sName = GetStringFromBytes(data_mdl, iChr + TEXT_NAME_9, TEXT_NAME_SIZE).Trim
                    listtextures.Add(sName)
                    iChr += TEXT_REC_SIZE_9
                Loop
            Else
                ' FSX and P3D records are TEXT_REC_SIZE_X (64) bytes, start right after the chunk
                ' header, and begin with the name. Example: a size field of 128 gives records at
                ' iTextSection+8 and iTextSection+72.
                iChr = iTextSection + 8
                iChr_End = CInt(Math.Min(CLng(iTextSection) + System.BitConverter.ToInt32(data_mdl, iTextSection + 4) - 1, data_mdl.Length - 1)) 'BitConverter.ToInt32 accesses little endian values (LSB to MSB)
                Do While iChr <= iChr_End
                    sName = GetStringFromBytes(data_mdl, iChr, TEXT_NAME_SIZE).Trim
                    listtextures.Add(sName)
                    iChr += TEXT_REC_SIZE_X
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads data.Length bytes from the file's start, or the whole file when data is empty, and
    ''' keeps ReadDataFile's count. A positive result drops to 0 unless there are at least 8 bytes,
    ''' the first 32-bit value equals &amp;H19920201 and the 16-bit header-size field at 4 equals
    ''' BGLHEADER_SIZE. Negative results pass through unchanged.
    ''' </summary>
    Function ReadBGL(ByVal sPath As String, ByRef data() As Byte) As Integer
        Dim fs As System.IO.FileStream = Nothing

        ReadBGL = ReadDataFile(sPath, data, 0, data.Length, False)
        If ReadBGL > 0 Then
            If data.Count < 8 OrElse BitConverter.ToInt32(data, 0) <> &H19920201 OrElse BitConverter.ToInt16(data, 4) <> &H38 Then 'Test BGL header size
                ReadBGL = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Callback for GetBglData. It receives the whole file buffer, the offset of a subsection's
    ''' first record, a running record offset and three caller-owned ByRef values for passing state
    ''' in and results out; returning True marks that call a success.
    ''' </summary>
    Delegate Function Process_GetBglData(ByRef data() As Byte, ByVal iOffset As Integer, ByVal iRec As Integer, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Boolean

    ''' <summary>
    ''' Loads the whole BGL and, for each section pointer whose ID equals iID, calls pProcessBGLData
    ''' once per record counted in each of that section's subsection pointers. Returns 1 if the last
    ''' call returned True, or if records were found with no callback; otherwise 0. When ReadBGL
    ''' fails, its 0 or -1 is returned instead.
    ''' </summary>
    Function GetBglData(ByVal sPath As String, ByVal iID As Integer, ByVal pProcessBGLData As Process_GetBglData, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Integer

        Dim iSecOffset As Integer 'Section ptr record
        Dim iNumIDRecs As Integer 'Sequence number of records in section ptr record
        Dim iRecOffset As Integer 'Start of section sub ptr record
        Dim iRec As Integer
        Dim iOffFSX As Integer
        Dim iOffP3D As Integer

        Dim data() As Byte = New Byte() {}
        Dim iLast_Offset As Integer
        Dim iLastOffset As Integer

        'Check file is valid BGL
        GetBglData = ReadBGL(sPath, data)
        If GetBglData > 0 Then
            If data.Length >= BGLHEADER_SIZE Then
                ' Last byte of the section pointer table: 56 header bytes plus 20 per section,
                ' minus one. With 2 sections this is 56 + 40 - 1 = 95, so the loop below visits
                ' pointers at 56 and 76.
                iLast_Offset = CInt(Math.Min(BGLHEADER_SIZE + CLng(System.BitConverter.ToUInt32(data, BGLHEADER_QTY_SECTPTR)) * SECTPTR_SIZE - 1, Integer.MaxValue)) '1st byte after sector pointer overview
            Else
                ' A buffer shorter than the header gets an unreachable bound, so the scan is
                ' skipped and 0 is returned.
                iLast_Offset = Integer.MaxValue
            End If

            GetBglData = 0
            ' The whole pointer table must be inside the buffer before it is scanned.
            If data.Count > iLast_Offset Then
                'Check for iID in sector overview block
                For iSecOffset = SECTPTR_OFFSET To iLast_Offset Step SECTPTR_SIZE
                    ' Each 20-byte pointer holds the section ID at +0, the offset of its
                    ' subsection pointers at +12 and their total byte size at +16.
                    iRecOffset = System.BitConverter.ToInt32(data, iSecOffset + 12) 'Offset of subsector pointers
                    ' Clamped to data.Length - 12 so that reading a subsection's count at +4 and
                    ' offset at +8 stays inside the buffer.
                    iLastOffset = CInt(Math.Min(CLng(iRecOffset) + System.BitConverter.ToInt32(data, iSecOffset + 16) - 1, data.Length - 12))  'End of subsectors
                    ' A negative offset turns the inner loop into 0 To -1, which runs zero times.
                    If iRecOffset < 0 Then
                        iRecOffset = 0
                        iLastOffset = -1
                    End If
                    For iRec = iRecOffset To iLastOffset Step SECT_SIZE_SUBSECTPTR
                        ' The ID test reads the section pointer, not the subsection, so every
                        ' subsection of a matching section is processed.
                        If System.BitConverter.ToInt32(data, iSecOffset + 0) = iID Then 'found ID in sub sector offset.
                            ' Both offsets start at the subsection's first record; the callback
                            ' gets iOffFSX unchanged on every call.
                            iOffFSX = System.BitConverter.ToInt32(data, iRec + 8) 'offset of first record of ID
                            iOffP3D = iOffFSX
                            'Search records for iID in sub ptrs
                            For iNumIDRecs = 1 To System.BitConverter.ToInt32(data, iRec + 4)
                                If Not pProcessBGLData Is Nothing Then
                                    ' Each call overwrites the result, so a later False cancels an
                                    ' earlier True.
                                    If pProcessBGLData(data, iOffFSX, iOffP3D, param1, param2, param3) Then
                                        GetBglData = 1
                                    Else
                                        GetBglData = 0
                                    End If
                                Else
                                    GetBglData = 1
                                End If
                                Select Case iID
                                    ' Only MDLDATA records advance the second offset, by their
                                    ' fixed 24-byte size; for other IDs both offsets stay on the
                                    ' first record for every call.
                                    Case SECTPTR_ID_MDLDATA
                                        iOffP3D += MDLDATA_SIZE
                                End Select
                            Next
                        End If
                    Next
                Next
            End If
        End If

        ' Drops the buffer reference and lets the UI process pending window messages before
        ' returning.
        data = New Byte() {}
        Application.DoEvents()
        Return GetBglData
    End Function

    ''' <summary>
    ''' Calls GetAirportData with no ICAO and no callback. An empty ICAO skips the record scan, so
    ''' the result is ReadBGL's positive byte count when the pointer table has an entry with the
    ''' airport ID, and 0 otherwise.
    ''' </summary>
    Function FileContainsAirportData(ByRef sPath As String) As Integer
        Return GetAirportData(sPath, "", Nothing, Nothing, Nothing, Nothing)
    End Function

    'The input BGL data buffer can be assigned but does not need to be initialized.
    Delegate Function Process_GetAirportData(ByRef data() As Byte, ByVal iRec As Integer, _
                                             ByVal iNameData As Integer, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Boolean

    'Returns: 1 if airport(s) is in BGL
    Function GetAirportData(ByVal sPath As String, ByVal sICAO As String, ByVal pProcessAirportData As Process_GetAirportData, ByRef param1 As Object, ByRef param2 As Object, ByRef param3 As Object) As Integer
        ' Holds one character code during ICAO encoding.
        Dim a As Integer 'ICAO code as integer array
        Dim data() As Byte = New Byte() {}
        Dim iOffset_SectionStart As Integer

        Dim iNumSections As Integer
        Dim iOffset_SectionPtr As Integer
        Dim iOffset_SubSect As Integer
        Dim iOffset_IDSection As Integer
        Dim iOffset_IDRecs As Integer
        Dim iNumIDRecs As Integer
        Dim iOffset_LastSection As Integer
        Dim ICAO_Code As Integer
        Dim sICAO1 As String
        Dim iChr As Integer = -1


        ' Reads the BGL in stages: a 1001-byte probe, then the full pointer table if the probe is
        ' too short, and the whole file only when an ICAO is given. "*" hands every airport record
        ' to the callback; any other code stops after the first airport whose encoded ICAO
        ' matches.
        Try
            ' A 1001-element buffer makes ReadBGL read just the first 1001 bytes, which covers the
            ' header and up to 47 section pointers.
            ReDim data(1000)

            ' Check for BGL file structure
            GetAirportData = ReadBGL(sPath, data)

            If GetAirportData > 24 Then 'FSX BGL header is 20 bytes longer than FS9
                ' One past the pointer table is 56 + count × 20. For example, 60 sections give
                ' 1256, more than the probe holds, so the buffer is resized and reread.
                iOffset_LastSection = BGLHEADER_SIZE + CInt(System.BitConverter.ToUInt32(data, BGLHEADER_QTY_SECTPTR)) * SECTPTR_SIZE 'last byte offset +1 of section ptr
                If data.Length < iOffset_LastSection Then
                    ReDim data(iOffset_LastSection - 1)
                    ' A short reread means the pointer table is truncated, and the file counts as
                    ' having no airports.
                    If ReadBGL(sPath, data) < iOffset_LastSection Then
                        GetAirportData = 0
                    End If
                End If

                If GetAirportData > 0 Then
                    'Find IDsection
                    For iOffset_SectionPtr = SECTPTR_OFFSET To iOffset_LastSection - 1 Step SECTPTR_SIZE
                        ' Only the low byte of each pointer ID is compared. When nothing matches,
                        ' the loop variable ends exactly at iOffset_LastSection, which the next
                        ' test detects.
                        If data(iOffset_SectionPtr) = SECTPTR_ID_AIRPORT Then Exit For
                    Next
                    If iOffset_SectionPtr < iOffset_LastSection Then

                        If sICAO <> "" Then
                            ' Find 1st identical airports in each file
                            ReDim data(-1)
                            ' data was emptied just above, so ReadBGL loads the whole file and
                            ' records anywhere in it can be reached.
                            If ReadBGL(sPath, data) > 0 Then
                                'Get ICAO code as integer
                                ICAO_Code = 0
                                ' Encodes the code in base 38: digits become 2 to 11 (Asc - 46)
                                ' and letters 12 to 37 (Asc - 53). For example, "AB" gives 12,
                                ' then 12 × 38 + 13 = 469.
                                sICAO1 = sICAO.ToUpper
                                Do While sICAO1.Length > 0
                                    a = Asc(sICAO1.Chars(0))
                                    If a > 0 Then
                                        If a >= Asc("A") Then
                                            a -= 53 'First 26 code numbers are "A to Z",then '_, then next 9 code numbers are "A0 to A9"
                                        Else
                                            a -= 46 ' '_' is the 1st code number which is not "A to Z"
                                        End If
                                        ICAO_Code = ICAO_Code * ICAOCODE_MULT + a
                                        sICAO1 = sICAO1.Substring(1)
                                    End If
                                Loop
                                'Find IDsection
                                iOffset_IDSection = BGLHEADER_SIZE + CInt(System.BitConverter.ToUInt32(data, BGLHEADER_QTY_SECTPTR)) * SECTPTR_SIZE - 1 '1st byte after sector pointer overview
                                GetAirportData = 0
                                If data.Count > iOffset_IDSection Then
                                    iChr = -1
                                    ' Finds the NAMES section; the first entry of its subsection
                                    ' pointers gives, at +8, the offset passed to the callback as
                                    ' iNameData, which stays -1 if there is no such section.
                                    For iOffset_SectionPtr = BGLHEADER_SIZE To iOffset_IDSection Step SECTPTR_SIZE
                                        If System.BitConverter.ToInt32(data, iOffset_SectionPtr + SECTPTR_ID) = SECTPTR_ID_NAMES Then
                                            iNumSections = System.BitConverter.ToInt32(data, iOffset_SectionPtr + 12)
                                            iChr = System.BitConverter.ToInt32(data, iNumSections + SUBSECT_OFFSET_SECT)
                                            Exit For
                                        End If
                                    Next
                                    For iOffset_SectionPtr = BGLHEADER_SIZE To iOffset_IDSection Step SECTPTR_SIZE
                                        iOffset_SubSect = System.BitConverter.ToInt32(data, iOffset_SectionPtr + SECTPTR_OFFSET_SUBSECTPTRS)
                                        iOffset_LastSection = iOffset_SubSect + System.BitConverter.ToInt32(data, iOffset_SectionPtr + 16)
                                        ' Subsection entries are 16 bytes. The airport test reads
                                        ' the enclosing section pointer's ID, not the entry.
                                        For iOffset_IDRecs = iOffset_SubSect To iOffset_LastSection - 1 Step SECT_SIZE_SUBSECTPTR
                                            If System.BitConverter.ToInt32(data, iOffset_SectionPtr + SECTPTR_ID) = SECTPTR_ID_AIRPORT Then
                                                ' Airport records vary in length: each stores its
                                                ' own size as a 32-bit value at +2, used below to
                                                ' step to the next record, and the encoded ICAO at
                                                ' +&H28.
                                                iOffset_SectionStart = System.BitConverter.ToInt32(data, iOffset_IDRecs + SUBSECT_OFFSET_SECT) 'Offset of the section with the IDs
                                                For iNumIDRecs = 1 To CInt(System.BitConverter.ToUInt32(data, iOffset_IDRecs + SUBSECT_QTY_REC))
                                                    ' The stored ICAO field is divided by 32, dropping
                                                    ' its low five bits, before it is compared with the
                                                    ' encoded code; "*" matches every record.
                                                    If sICAO = "" Or sICAO = "*" Or ICAO_Code = CInt(System.BitConverter.ToUInt32(data, iOffset_SectionStart + AIRPORT_ICAO) \ 32) Then
                                                        If Not pProcessAirportData Is Nothing Then
                                                            If pProcessAirportData(data, iOffset_SectionStart, iChr, param1, param2, param3) Then
                                                                GetAirportData = 1
                                                            Else
                                                                GetAirportData = 0
                                                            End If
                                                        Else
                                                            GetAirportData = 1
                                                        End If
                                                        ' After a match on a specific code, sICAO is
                                                        ' cleared, which exits the record, subsection and
                                                        ' section loops, so only the first match is
                                                        ' reported.
                                                        If sICAO <> "" And sICAO <> "*" Then sICAO = ""
                                                        If sICAO = "" Then Exit For
                                                    End If
                                                    ' Steps to the next record by the size stored in the
                                                    ' current one.
                                                    iOffset_SectionStart += CInt(System.BitConverter.ToUInt32(data, iOffset_SectionStart + 2))
                                                Next
                                            End If
                                            If sICAO = "" Then Exit For
                                        Next
                                        If sICAO = "" Then Exit For
                                    Next
                                End If
                            Else
                                GetAirportData = 0
                            End If
                        End If
                    Else
                        GetAirportData = 0
                    End If
                End If
            Else
                GetAirportData = 0
            End If
        Catch ex As Exception When TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is IndexOutOfRangeException
            ' Offsets read from the file that point outside the buffer raise these exception types
            ' in BitConverter and array indexing; the error is shown and the file counts as having
            ' no airport.
            MsgBox("Airport """ & sICAO & """ included in the file """ & sPath & """ appears to be in a non-standard format")
            GetAirportData = 0
        End Try

        ' Drops the buffer reference and lets the UI process pending window messages.
        data = New Byte() {}
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Runs the FS9 compiler in a folder under the application's startup path on sPath_asm with the
    ''' /MDL switch. It succeeds when no exception occurs and standard output does not contain
    ''' "error" in any case; otherwise sMsg holds that output or the exception text.
    ''' </summary>
    Friend Function CompileASM(ByVal sPath_asm As String, ByRef sMsg As String) As Boolean
        Dim procCompile As System.Diagnostics.Process = Nothing
        Dim sOut As String = ""

        sMsg = ""
        sOut = ""
        procCompile = New Process()
        Try
            procCompile.StartInfo.FileName = Application.StartupPath & "\FS9 Compilers\BGLC_9.exe"
            procCompile.StartInfo.Arguments = "/MDL """ & sPath_asm & """"
            procCompile.StartInfo.UseShellExecute = False
            procCompile.StartInfo.RedirectStandardOutput = True
            procCompile.Start()
            ' Standard output is read to the end before WaitForExit, because waiting first can
            ' block once the child fills the output pipe.
            sOut = procCompile.StandardOutput.ReadToEnd()


            procCompile.WaitForExit()
            ' Only standard output is examined; standard error is not redirected.
            If sOut.IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0 Then
                sMsg = sOut
            End If

        Catch ex As Exception
            sMsg = "Unable to compile " & sPath_asm & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf
        Finally
            ' Disposes the process in Finally, including when Start throws because the compiler is
            ' missing.
            procCompile.Dispose()
        End Try

        Return (sMsg = "")
    End Function

    ''' <summary>
    ''' Reads the whole file (count -1) into buffer, reallocating it when it is too small, and
    ''' returns ReadBinaryFile's count, 0 or -1.
    ''' </summary>
    Friend Function GetMdlFile(ByVal sPath As String, ByRef buffer() As Byte, ByVal bMsg As Boolean) As Integer
        Return ReadBinaryFile(sPath, buffer, 0, -1, bMsg)
    End Function
    ''' <summary>
    ''' Writes exactly the RIFF chunk: the size field at offset 4 plus its 8-byte header, so bytes
    ''' beyond that in a larger buffer are not saved. The buffer needs at least 8 bytes.
    ''' </summary>
    Friend Function SaveMdlFile(ByVal sPath As String, ByRef buffer() As Byte, ByVal bBackup As Boolean) As Boolean
        Return WriteBinaryFile(sPath, buffer, 0, System.BitConverter.ToInt32(buffer, 4) + 8, bBackup)
    End Function

    ' for RandomAccess File access

    Friend Function ReadDataFile(ByVal sPath As String, ByRef buffer() As Byte, _
                                 ByVal nOffset As Long, ByVal nBytesToRead As Integer, _
                                 ByVal bMsg As Boolean) As Integer
        ' Public entry to ReadBinaryFile; a count of 0 or less reads the whole file.
        Return ReadBinaryFile(sPath, buffer, nOffset, nBytesToRead, bMsg)
    End Function

    ''' <summary>
    ''' Public entry to WriteBinaryFile for writing at any file offset.
    ''' </summary>
    Friend Function WriteDataFile(ByVal sPath As String, ByRef buffer() As Byte, ByVal nOffset As Long, _
                                  ByVal nBytesToWrite As Integer, _
                                  ByVal bBackup As Boolean) As Boolean
        Return WriteBinaryFile(sPath, buffer, nOffset, nBytesToWrite, bBackup)
    End Function

    ''' <summary>
    ''' Returns the number of bytes requested, not the count Read reported, after a successful read.
    ''' It returns 0 for an empty path or a missing file, and -1 when nothing was read or an
    ''' exception occurred; an exception also shows a critical message box.
    ''' </summary>
    Private Function ReadBinaryFile(ByVal sPath As String, ByRef buffer() As Byte, _
                                    ByVal nOffset As Long, ByVal nBytesToRead As Integer, _
                                    ByVal bMsg As Boolean) As Integer

        Dim fs As System.IO.FileStream = Nothing

        ReadBinaryFile = -1
        Try
            If sPath <> "" Then
                If System.IO.File.Exists(sPath) Then
                    fs = System.IO.File.OpenRead(sPath)
                    ' A count of 0 or less means the whole file, as long as the file length fits
                    ' in an Integer.
                    If nBytesToRead <= 0 And fs.Length < Integer.MaxValue Then
                        nBytesToRead = CInt(fs.Length)
                    End If
                    ' The buffer is reallocated, losing its contents, only when it is too small; a
                    ' larger buffer is kept, so its Length can exceed what the file supplied.
                    If buffer.GetUpperBound(0) < nBytesToRead - 1 Then
                        ReDim buffer(nBytesToRead - 1)
                    End If
                    ' Seek's return value confirms the position. A nonzero offset past the end
                    ' still seeks, the Read below then returns 0, and the result stays -1.
                    If nOffset = 0 OrElse fs.Seek(nOffset, IO.SeekOrigin.Begin) = nOffset Then
                        ' A single Read fills the buffer from index 0, whatever nOffset is.
                        If fs.Read(buffer, 0, nBytesToRead) > 0 Then
                            ReadBinaryFile = nBytesToRead
                        End If
                    End If
                Else
                    If bMsg Then MsgBox("File """ & sPath & """ does not exist.")
                    Return 0
                End If
            Else
                Return 0
            End If

        Catch ex As Exception
            MsgBox("Unable to access """ & sPath & """." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Return -1
        Finally
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Writes nBytesToWrite bytes from buffer index nOffset to the same offset in the file. Returns
    ''' True when the stream position moved past nOffset.
    ''' </summary>
    Private Function WriteBinaryFile(ByVal sPath As String, ByVal buffer() As Byte, _
                                     ByVal nOffset As Long, ByVal nBytesToWrite As Integer, _
                                     ByRef bBackup As Boolean) As Boolean
        Dim fs As System.IO.FileStream = Nothing

        WriteBinaryFile = False
        ' With bBackup set, BackupFile must return 0 or more before anything is written; otherwise
        ' the result is False and the file is untouched.
        If sPath <> "" And (Not bBackup OrElse BackupFile(sPath) >= 0) Then
            Try
                ' Creates a missing target folder first, because File.OpenWrite fails when the
                ' directory does not exist.
                Dim sPathFolder As String = GetFolder(sPath)
                If Not My.Computer.FileSystem.DirectoryExists(sPathFolder) Then
                    My.Computer.FileSystem.CreateDirectory(sPathFolder)
                End If

                ' File.OpenWrite opens without truncating, so bytes beyond the written range stay
                ' in the file.
                fs = File.OpenWrite(sPath)
                If Not fs Is Nothing Then
                    If nOffset = 0 OrElse fs.Seek(nOffset, SeekOrigin.Begin) = nOffset Then
                        ' nOffset is both the buffer index and the file position, so the buffer
                        ' must hold the data at its file offset.
                        fs.Write(buffer, CInt(nOffset), nBytesToWrite)
                        WriteBinaryFile = fs.Position > nOffset
                    End If
                End If

            Catch ex As Exception
                ' ExMessage reports the failure, and the result stays False.
                ExMessage("Unable to write", sPath, ex.Message, True)
            Finally
                If Not fs Is Nothing Then
                    fs.Close()
                    fs.Dispose()
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Parses hex digits with no prefix, so "1A" gives 26; an empty string gives 0, and a parse
    ''' error shows a message box and gives -1. HexNumber reads eight digits as two's complement, so
    ''' "FFFFFFFF" also gives -1.
    ''' </summary>
    Function HexStrToInt(ByVal sOffset As String) As Integer
        Try
            If sOffset = "" Then
                Return 0
            Else
                Return Int32.Parse(sOffset, System.Globalization.NumberStyles.HexNumber)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Uses Encoding.Default, the platform's default encoding, not strict ASCII, so characters
    ''' outside ASCII follow that encoding's rules.
    ''' </summary>
    Function GetBytesFromString_ASCII(ByRef sString As String) As Byte()
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        Return enc.GetBytes(sString)
    End Function

    ''' <summary>
    ''' Builds a string one byte per character with Chr, stopping at a zero byte, after nChr
    ''' characters or at the array end. A negative nChr never counts down to 0, so it means no
    ''' limit, and a start past the end gives "". For example, bytes T, E, X, T, 0 with nChr 64 give
    ''' "TEXT".
    ''' </summary>
    Function GetStringFromBytes(ByRef aByte() As Byte, ByVal iChr As Integer, ByVal nChr As Integer) As String
        Dim iChr_End As Integer
        Dim sChars As String = ""

        iChr_End = UBound(aByte)
        Do While iChr <= iChr_End
            If aByte(iChr) = 0 Or nChr = 0 Then Exit Do
            sChars &= Chr(aByte(iChr))
            nChr -= 1
            iChr += 1
        Loop
        Return sChars
    End Function

    ''' <summary>
    ''' Formats up to nChr bytes as two-digit hex. With bPairs the bytes keep their order, each
    ''' followed by a space, so 01 02 gives "01 02 "; without it each byte is prepended, so 01 02
    ''' gives "0201", reading the bytes as one little-endian number.
    ''' </summary>
    Function GetHexStringFromBytes(ByRef aByte() As Byte, ByVal iChr As Integer, ByVal nChr As Integer, ByVal bUpper As Boolean, ByVal bPairs As Boolean) As String
        Dim iChr_End As Integer
        Dim sChars As String = ""
        Dim sFormat As String

        iChr_End = UBound(aByte)
        If bUpper Then
            sFormat = "X2"
        Else
            sFormat = "x2"
        End If
        Do While iChr <= iChr_End And nChr > 0
            If bPairs Then
                sChars = sChars & aByte(iChr).ToString(sFormat) & " "
            Else
                sChars = aByte(iChr).ToString(sFormat) & sChars
            End If
            nChr -= 1
            iChr += 1
        Loop
        Return sChars
    End Function

    ''' <summary>
    ''' Reads nInts 32-bit floats from iStart, scales each by nMul, rounds with CInt (halves go to
    ''' the even neighbour), left-pads each to the digit count of nMul and joins them with spaces.
    ''' bMinus prefixes non-negative values with a space so signs align: 1.25 and -0.5 with nMul 100
    ''' give " 125 -50".
    ''' </summary>
    Function GetIntsFromSinglesFromBytes(ByRef aByte() As Byte, ByVal iStart As Integer, ByVal nInts As Integer, ByVal nMul As Integer, ByVal bMinus As Boolean) As String
        Dim iChr_End As Integer
        Dim sNum As String
        Dim sNums As String = ""

        iChr_End = UBound(aByte)
        Do While iStart <= iChr_End And nInts > 0
            sNum = CInt(CSng(BitConverter.ToSingle(aByte, iStart) * nMul)).ToString
            If bMinus And Not sNum.StartsWith("-") Then
                sNum = " " & sNum
            End If
            sNums = sNums & sNum.PadLeft(CStr(nMul).Length) & " "
            nInts -= 1
            iStart += 4
        Loop

        ' At least one value must be read; otherwise the string is empty, Substring gets a length
        ' of -1 and throws.
        Return sNums.Substring(0, sNums.Length - 1)
    End Function

    ''' <summary>
    ''' Formats nSingles floats with sFormat, left-pads each to the format's length without its #
    ''' signs and joins them with sSep. For example, 1.5 and -2 with "0.000", a space separator and
    ''' bMinus give " 1.500 -2.000".
    ''' </summary>
    Function GetSinglesFromBytes(ByRef aByte() As Byte, ByVal iStart As Integer, ByVal nSingles As Integer, _
                                 ByVal sFormat As String, ByVal sSep As String, ByVal bMinus As Boolean) As String
        Dim iChr_End As Integer
        Dim snum As String
        Dim snums As String = ""
        Dim nValue As Single
        iChr_End = UBound(aByte)
        Do While iStart <= iChr_End And nSingles > 0
            nValue = BitConverter.ToSingle(aByte, iStart)
            snum = nValue.ToString(sFormat)
            If bMinus And Not snum.StartsWith("-") Then
                snum = " " & snum
            End If
            snums = snums & snum.PadLeft(sFormat.Replace("#", "").Length) & sSep
            nSingles -= 1
            iStart += 4
        Loop
        ' With a non-empty sSep and no value read, this Substring gets a negative length and
        ' throws.
        Return snums.Substring(0, snums.Length - sSep.Length)
    End Function

    ''' <summary>
    ''' Copies from the start of bSource; iOffset_Dest comes back advanced past the copied range.
    ''' </summary>
    Sub CopyBytes(ByVal bSource() As Byte, ByRef bDest() As Byte, ByRef iOffset_Dest As Integer, ByVal nBytes As Integer)
        CopyBytes(bSource, bDest, 0, iOffset_Dest, nBytes)
    End Sub

    ''' <summary>
    ''' Copies nBytes, or all of bSource when nBytes is negative, from iOffset_Source to
    ''' iOffset_Dest, zero-filling what the source cannot supply. Both offsets are ByRef and end
    ''' just past their ranges, so calls can be chained to append data.
    ''' </summary>
    Sub CopyBytes(ByVal bSource() As Byte, ByRef bDest() As Byte, ByRef iOffset_Source As Integer, ByRef iOffset_Dest As Integer, ByVal nBytes As Integer)

        Dim i_Dest As Integer

        ' Any exception is caught and discarded, leaving the destination partly written with no
        ' report.
        Try
            If nBytes < 0 Then
                nBytes = bSource.Length
            End If
            If UBound(bDest) < iOffset_Dest + nBytes - 1 Then
                ' Growth adds slack of half the old size or nBytes, whichever is larger. For
                ' example, upper bound 99, offset 90 and 20 bytes need index 109, and the new
                ' upper bound is 90 + 20 + 49 = 159. Since bDest is ByRef, the caller's array is
                ' replaced.
                ReDim Preserve bDest(CInt(iOffset_Dest + nBytes + Math.Max(UBound(bDest) \ 2, nBytes)))
            End If
            i_Dest = iOffset_Dest
            For iOffset_Source = iOffset_Source To Math.Min(iOffset_Source + nBytes, bSource.Length) - 1
                bDest(iOffset_Dest) = bSource(iOffset_Source)
                iOffset_Dest += 1
            Next
            ' Zero-fills the rest of the nBytes range when the source ran out; after a full copy
            ' the loop runs zero times.
            For iOffset_Dest = iOffset_Dest To i_Dest + nBytes - 1
                bDest(iOffset_Dest) = 0
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns a new array of exactly nBytes (all of bSource when negative), copied from iOffset
    ''' and zero-padded past the source end, and advances iOffset by the bytes taken. A 10-byte
    ''' source, offset 8 and nBytes 4 give two source bytes then two zeros, and iOffset ends at 10.
    ''' </summary>
    Function GetBytes(ByVal bSource() As Byte, ByRef iOffset As Integer, ByVal nBytes As Integer) As Byte()
        Dim bDest() As Byte
        Dim i As Integer

        If nBytes < 0 Then
            nBytes = bSource.Length
        End If
        ReDim bDest(nBytes - 1)
        For i = 0 To Math.Min(nBytes, bSource.Length - iOffset) - 1
            bDest(i) = bSource(iOffset)
            iOffset += 1
        Next
        ' i already points at the first unfilled slot; if the copy loop ran zero times, i is 0 and
        ' the whole array is zeroed.
        For i = i To nBytes - 1
            bDest(i) = 0
        Next
        Return bDest
    End Function

    ''' <summary>
    ''' Accepts standard hyphenated GUID text, which System.Guid parses, or the 32-digit hyphen-free
    ''' FS9 form, which GuidFromFS9Format converts first. Empty input gives the default Guid, and
    ''' malformed input gives Guid.Empty instead of throwing.
    ''' </summary>
    Function MakeGuidFromString(ByVal sGuid As String) As System.Guid
        Try
            If sGuid = "" Then
                Return New System.Guid()
            Else
                If sGuid.IndexOf("-") < 0 Then
                    sGuid = GuidFromFS9Format(sGuid)
                    If sGuid = "" Then Return Guid.Empty
                End If
                Return New System.Guid(sGuid)
            End If
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds a Guid from the 16 bytes at iOffset, zero-padded past the array end. CopyBytes grows
    ''' the empty buffer with slack, to 33 bytes here (upper bound 0 + 16 + 16), so ReDim Preserve
    ''' trims it to the 16 bytes the Guid constructor requires.
    ''' </summary>
    Function MakeGuidFromBytes(ByVal data() As Byte, ByVal iOffset As Integer) As System.Guid
        Dim guidBytes() As Byte = New Byte() {}
        CopyBytes(data, guidBytes, iOffset, 0, 16)
        Try
            ReDim Preserve guidBytes(15)
            Return New Guid(guidBytes)
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Converts 8-4-4-4-12 GUID text to 32 hex digits: group 1 unchanged, group 3 before group 2,
    ''' the two bytes of group 4 and the first two of group 5 as one reversed run, then the last
    ''' four bytes reversed. So 00112233-4455-6677-8899-AABBCCDDEEFF gives
    ''' 0011223366774455BBAA9988FFEEDDCC. A wrong length, a hyphen outside positions 8, 13, 18 and
    ''' 23, or any other non-hex character gives "".
    ''' </summary>
    Function GuidToFS9Format(ByVal sGuid As String) As String
        ' A leading brace removes both the first and the last character, assuming a closing brace
        ' is there.
        If sGuid.StartsWith("{") Then sGuid = sGuid.Substring(1, sGuid.Length - 2)
        If sGuid.Length = 36 Then
            For i As Integer = sGuid.Length - 1 To 0 Step -1
                If sGuid(i) = "-" Then
                    If Not (i = 8 Or i = 13 Or i = 18 Or i = 23) Then Return ""
                ElseIf "1234567890ABCDEFabcdef".IndexOf(sGuid(i)) < 0 Then
                    Return ""
                End If
            Next
            Return sGuid.Substring(0, 8) & sGuid.Substring(14, 4) & sGuid.Substring(9, 4) & _
                sGuid.Substring(26, 2) & sGuid.Substring(24, 2) & sGuid.Substring(21, 2) & _
                sGuid.Substring(19, 2) & _
                sGuid.Substring(34, 2) & sGuid.Substring(32, 2) & sGuid.Substring(30, 2) & _
                sGuid.Substring(28, 2)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Reverses GuidToFS9Format: 32 hex digits are rebuilt into the hyphenated form, so
    ''' 0011223366774455BBAA9988FFEEDDCC gives back 00112233-4455-6677-8899-AABBCCDDEEFF. Any other
    ''' length or a non-hex character gives "".
    ''' </summary>
    Function GuidFromFS9Format(ByVal sGuid As String) As String
        If sGuid.Length = 32 Then
            For i As Integer = 0 To sGuid.Length - 1
                If "1234567890ABCDEFabcdef".IndexOf(sGuid(i)) < 0 Then Return ""
            Next
            Return sGuid.Substring(0, 8) & "-" & sGuid.Substring(12, 4) & "-" & sGuid.Substring(8, 4) & "-" & _
                   sGuid.Substring(22, 2) & sGuid.Substring(20, 2) & "-" & sGuid.Substring(18, 2) & sGuid.Substring(16, 2) & sGuid.Substring(30, 2) & sGuid.Substring(28, 2) & _
                   sGuid.Substring(26, 2) & sGuid.Substring(24, 2)
        Else
            Return ""
        End If
    End Function

End Module
