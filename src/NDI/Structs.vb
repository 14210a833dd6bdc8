Imports System.Runtime.InteropServices

Namespace NDI
    ''' <summary>
    ''' Native code reads this structure, so field order and sizes must match its layout. VB
    ''' structures are laid out sequentially by default.
    ''' </summary>
    Public Structure find_create_t
        ''' <summary>
        ''' Without U1 the Boolean is marshalled as a 4-byte value, which shifts the pointers that
        ''' follow it.
        ''' </summary>
        <MarshalAs(UnmanagedType.U1)>
        Public show_local_sources As Boolean
        Public p_groups As IntPtr
        Public p_extra_ips As IntPtr
    End Structure

    ''' <summary>
    ''' Field order mirrors the native video frame. A packed BGRA row is xres * 4 bytes, so a
    ''' 1920-wide row is 7680 bytes. Step between rows by line_stride_in_bytes, which can be larger
    ''' or negative.
    ''' </summary>
    Public Structure video_frame_v2_t
        ' The resolution of this frame.
        Public xres As Integer, yres As Integer
        ' What FourCC this is with.
        Public FourCC As NDIlib_FourCC_type_e
        ' What is the frame-rate of this frame? 
        ' For instance NTSC is 30000,1001 = 30000/1001 = 29.97 fps
        Public frame_rate_N As Integer, frame_rate_D As Integer
        ' What is the picture aspect ratio of this frame?
        ' For instance 16.0/9.0 = 1.778; 4.0 / 3.0 = 1.333
        ' If zero this is 1:1 (square pixels)
        Public picture_aspect_ratio As Single
        ' Is this a fielded frame, or is it progressive?
        Public frame_format_type As NDIlib_frame_format_type_e
        ' The timecode of this frame in 100 nanoseconds intervals
        Public timecode As Long
        ' The pixel data
        Public p_data As IntPtr
        ' The amount of memory between each row of pixels in the image. This may be negative.
        Public line_stride_in_bytes As Integer
        ' Per frame metadata for this frame. This is a NULL terminated UTF8 string should 
        ' you want any meta-data. If you do not want any, then this can be null. This is a 
        ' pointer that will be valid until the next call or free for this video frame. 
        Public p_metadata As IntPtr
        ' This is only valid when receiving a frame and is specified as a 100-nanosecond
        ' time that was the exact moment that the frame was submitted by the sending side.
        ' This is generated on the receive side by the time that it is received. Otherwise 
        ' it should always be set to NDIlib_recv_timestamp_undefined for frames that are
        ' being sent.
        Public timestamp As Long

    End Structure

    ''' <summary>
    ''' The unsigned fields mirror the native layout. With the default stride, 2 channels of 1600
    ''' samples give a 6400-byte stride and a 12800-byte buffer.
    ''' </summary>
    Public Structure NDIlib_audio_frame_t

        ' The sample-rate of this buffer. 
        Public sample_rate As UInteger

        ' The number of audio channels. 
        Public no_channels As UInteger

        ' The number of audio samples per channel. 
        Public no_samples As UInteger

        ' The timecode of this frame in 100-nanosecond intervals. 
        Public timecode As Long

        ' The audio data. This is planar floating point data. The buffer length is
        ' (channel_stride_in_bytes * no_channels).
        Public p_data As IntPtr

        ' ** THIS MAY NOT BE SPECIFIED IF USING V3 SDK VERSION (This is advanced users only) **
        '
        ' The amount of data between each channel in the buffer (in bytes).
        '
        ' This MUST be a multiple of sizeof(float). Specifying a value of 0 is the same as 
        ' specifying sizeof(float) * no_samples which is the "standard" audio format for 
        ' the SDK. If you allocate your own audio data it is recommended that you do so 
        ' using the NDIlib_util_audio_to_frame_v2_t utility function which handles the 
        ' allocation and creation of the data. If you specify something other than the 
        ' default value, it should be ensured that this value is a multiple of the size 
        ' of a float.
        Public channel_stride_in_bytes As UInteger

    End Structure

    ''' <summary>
    ''' Both fields point to UTF-8 text in native memory, so they must be converted before use as
    ''' .NET strings.
    ''' </summary>
    Public Structure NDIlib_source_t

        ' A UTF8 string that provides a user readable name of this source. 
        ' This can be used for serialization, etc...
        Public p_ndi_name As IntPtr

        ' A UTF8 string that provides the actual network address and any parameters. 
        ' This is not meant to be application readable and might well change in the future. 
        ' This can be nullptr and if it is it will be automatically deduced from p_ndi_name
        ' which is the best way to use this.
        Public p_ip_address As IntPtr

    End Structure

    ' This describes a single "tally" metadata packet. This can be sent from a receiver back to a
    ' sender to inform the sender whether it is on program output or preview output.
    Public Structure NDIlib_tally_t

        ' Is this currently on program output.
        <MarshalAs(UnmanagedType.U1)>
        Public on_program As Boolean

        ' Is this currently on preview output. 
        <MarshalAs(UnmanagedType.U1)>
        Public on_preview As Boolean
    End Structure

    ''' <summary>
    ''' Length counts the terminating NULL, so "abc" has length 4, and 0 means the terminator marks
    ''' the end. Timecode ticks are 100 ns, so one second is 10,000,000.
    ''' </summary>
    Public Structure NDIlib_metadata_frame_t

        ' The length of the string in UTF8 characters. This includes the NULL terminating character. 
        ' If this is 0, then the length is assume to be the length of a NULL terminated string.
        Public length As UInteger

        ' The timecode of this frame in 100 nanosecond intervals. 
        Public timecode As Long

        ' The metadata. This is a NULL terminated UTF8 string. It is in an XML format but this can 
        ' vary depending on particular sources and even per-frame. If you do not want to parse XML 
        ' then you can safely ignore this value, however it will always be a NULL terminated UTF8 
        ' string when it is specified. The buffer length is (length * sizeof(char)).
        Public p_data As IntPtr

    End Structure

End Namespace
