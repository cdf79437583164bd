/*
 * Lists the command ids that are written as the leading field of request packets and checked at
 * the start of replies, together with the result codes.
 */
namespace SMRemoteCom.Commands
{
    public enum RemoteCommandType
    {
        Unknown          = 0,
        Echo             = 1,
        GetPlan          = 2,
        GetBasicStatus   = 3,
        GetMainStatus    = 4,
        LoadProgram      = 5,
        GetIOStatus      = 6,
        GetAlarm         = 7,
        GetTechnology     = 8,
        Lock             = 9,
        GetPlanEx        = 10,
        StartWork        = 11,
        CncReset        = 12,   
        PalletExchange  = 13,
    }

    /// <summary>
    /// CommandFailed takes the implicit value 1, and CommandUnknow is set apart at 100.
    /// </summary>
    public enum RemoteCommandResultType
    {
        Ok = 0,
        CommandFailed,
        CommandUnknow = 100
    }
}
