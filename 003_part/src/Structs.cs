// The C structures that Module1 reaches through pointers.

/// <summary>
/// A checked file: its name, empty while it was never opened, and its handle, 0 when closed.
/// </summary>
internal unsafe struct JFILE
{
    public const int NameLength = 260;
    public fixed char name[NameLength];
    public int fp;
}

/// <summary>
/// The state of a permutation map; its arrays are freed by permute_map_destroy.
/// </summary>
internal unsafe struct permute_track
{
    public int at_beginning;
    public int* map;
    public int* inverse;
    public int* position;
    public int* direction;
}

/// <summary>
/// Wichmann-Hill generator state, with the spare deviate of the polar method.
/// </summary>
internal struct CWichmanRNG
{
    public short ix;
    public short iy;
    public short iz;
    public int need_new;
    public double spare;

    public CWichmanRNG()
    {
        ix = 0;
        iy = 0;
        iz = 0;
        need_new = 1;
        spare = 0.0;
    }
}

internal struct COriginalRNG
{
    public int seed;
}
