/// <summary>
/// Value struct carrying three integer counts with no behavior of its own.
/// </summary>
public struct OutdoorTrapResult
{
    public int zsKilled;
    public int zsWounded;
    public int usesLeft;
}
