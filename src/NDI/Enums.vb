' Defines the enumerations used by the NDI structures: pixel formats stored as packed
' four-character codes, the field layout of a video frame, and codes for the kind of frame
' received.
Namespace NDI
    Public Enum NDIlib_FourCC_type_e As UInteger
        ''' <summary>
        ''' Each code packs four ASCII characters little-endian, with the first character in the
        ''' lowest byte, so UYVY sits in memory as the bytes U, Y, V, Y.
        ''' </summary>
        NDIlib_FourCC_type_UYVY = Asc("U"c) + (Asc("Y"c) << 8) + (Asc("V"c) << 16) + (Asc("Y"c) << 24)
        NDIlib_FourCC_type_UYVA = Asc("U"c) + (Asc("Y"c) << 8) + (Asc("V"c) << 16) + (Asc("A"c) << 24)
        NDIlib_FourCC_type_BGRA = Asc("B"c) + (Asc("G"c) << 8) + (Asc("R"c) << 16) + (Asc("A"c) << 24)
        NDIlib_FourCC_type_BGRX = Asc("B"c) + (Asc("G"c) << 8) + (Asc("R"c) << 16) + (Asc("X"c) << 24)
        NDIlib_FourCC_type_RGBA = Asc("R"c) + (Asc("G"c) << 8) + (Asc("B"c) << 16) + (Asc("A"c) << 24)
        NDIlib_FourCC_type_RGBX = Asc("R"c) + (Asc("G"c) << 8) + (Asc("B"c) << 16) + (Asc("X"c) << 24)
    End Enum

    Public Enum NDIlib_frame_format_type_e
        ''' <summary>
        ''' The explicit values, not the listed order, define each member, so progressive is 1 while
        ''' interleaved is 0.
        ''' </summary>
        NDIlib_frame_format_type_progressive = 1
        NDIlib_frame_format_type_interleaved = 0
        NDIlib_frame_format_type_field_0 = 2
        NDIlib_frame_format_type_field_1 = 3
    End Enum

    Public Enum NDIlib_frame_type_e

        NDIlib_frame_type_none = 0

        NDIlib_frame_type_video = 1

        NDIlib_frame_type_audio = 2

        NDIlib_frame_type_metadata = 3

        NDIlib_frame_type_error = 4

        ''' <summary>
        ''' Jumps to 100, leaving 5 through 99 unassigned.
        ''' </summary>
        NDIlib_frame_type_status_change = 100
    End Enum
End Namespace
