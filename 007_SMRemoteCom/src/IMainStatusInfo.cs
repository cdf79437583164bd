/*
 * Declares a dual COM interface that exposes a connection and read-only machine status properties,
 * along with the status enums used across the commands. Several of these enums are filled by
 * casting raw integers or bytes from replies. Callers can therefore meet values outside the named
 * members.
 */
using System;
using System.Runtime.InteropServices;

namespace SMRemoteCom
{
  [InterfaceType(ComInterfaceType.InterfaceIsDual)]
  public interface IMainStatusInfo
  {
    event EventHandler Disconnection;
    event EventHandler NewStatus;

    void Initialize(IntPtr windowHandle);
    bool Connect(string ipAddress, int port, int timeout);
    string IpAddress { get; }
    int Port { get; }
    bool Connected { get; }

    void Disconnect();

    bool DataValid { get; }
    MachineStatusType MachineStatus { get; } 
    double XAbsolute { get; } 
    double YAbsolute { get; } 
    double ZAbsolute { get; } 
    ProgramStatusType ProgramStatus { get; } 
    string CurrentProgram { get; } 
    double ProgramTimePreview { get; } 
    byte LaserComm { get; } 
    LaserStatusType LaserStatus { get; } 
    int Feed { get; } 
    uint LaserPower { get; } 
    double GasPressure { get; } 
    int LifeTimer { get; } 
    int WorkingTimer { get; } 
    int LaserOnTimer { get; } 
    double Offset { get; } 
    uint SerialNumber { get; } 
    double XRelative { get; } 
    double YRelative { get; } 
    double ZRelative { get; } 
    string SoftwareVersion { get; } 
    int CurrentTechnologyCode { get; } 
    double FocusingLensT { get; } 
    double ProtectiveWndT { get; } 
    double CollimatingLensT { get; } 
    double HousingT { get; } 
    AlarmCodes AlarmCodes { get; } 
    IOStatus IOStatus { get; } 
    LockStatusType LockStatus { get; } 
    int TubePieceCounter { get; } 
    byte ExeProgramDoneCounter { get; }
  }

  /// <summary>
  /// Values are explicit and not listed in ascending order; for example, Schedul is 65, between
  /// Zero and Run.
  /// </summary>
  public enum MachineStatusType
  {
    /// <summary>
    /// The initial state: machine off, no data received yet.
    /// </summary>
    MACHINE_CLOSED   = 0,
    Reset            = 1,
    Emergency        = 10,
    StandBy          = 13,
    Safety           = 15,
    Stop             = 20,
    Remote           = 30,
    MDI              = 40,
    Jog              = 50,
    Zero             = 60,
    Run              = 70,
    Schedul          = 65,
    Simulation       = 80,
    Ready            = 100
  }


  public enum ProgramStatusType
  {
    None        = 0,
    NotDone     = 1,
    Running     = 2,
    Done        = 3,
    Interrupted = 4
  }

  public enum LaserStatusType
  {
    Off     = 0,
    StartUp = 1,
    Ready   = 2
  }

  /// <summary>
  /// LockStatusType is sent and received as a single byte, so any new member must stay within 0 to
  /// 255.
  /// </summary>
  public enum LockStatusType
  {
    None  = 0,
    Off   = 1,
    On    = 2,
  }

  /// <summary>
  /// The loading, technology-saving and pallet-exchange status enums share one numbering, from 0
  /// None to 3 Failed. Each is cast directly from the integer in its status reply.
  /// </summary>
  public enum LoadingStatusType
  {
    None = 0,
    Done = 1,
    InProcess = 2,
    Failed = 3,
  }

  public enum SaveTechnologyStatusType
  {
    None = 0,
    Done = 1,
    InProcess = 2,
    Failed = 3,
  }

  public enum PalletExchangeStatusType
  {
    None = 0,
    Done = 1,
    InProcess = 2,
    Failed = 3,
  }
}
