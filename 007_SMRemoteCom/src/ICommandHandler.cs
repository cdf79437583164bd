/*
 * Declares the handler a COM client uses to connect to a machine by IP address and port and to
 * read its status, progress and readiness flags. It also issues commands: program loading,
 * technology saving, locking, starting work, CNC reset and pallet exchange. Disconnection and
 * NewStatus events notify the client.
 */
using System;
using System.Runtime.InteropServices;
using SMRemoteCom.Commands;

namespace SMRemoteCom
{
    /// <summary>
    /// InterfaceIsDual exposes the interface to COM through both IDispatch late binding and a
    /// vtable.
    /// </summary>
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICommandHandler
    {
        event EventHandler Disconnection;
        event EventHandler NewStatus;
        string IpAddress { get; }
        int Port { get; }
        bool Connected { get; }
        BasicStatus Status { get; }

        LoadingStatusType LoadingStatus { get; }
        SaveTechnologyStatusType SavingTechnologyStatus { get; }
        PalletExchangeStatusType PalletExchangeStatus { get; }

        bool ReadyForLoading { get; }
        bool ReadyForStartWork { get; }
        bool ReadyForPalletExchange { get; }

        void Initialize(IntPtr windowHandle);
        bool Connect(string ipAddress, int port, int timeout);

        void Disconnect();


        SheetsPlan GetSheetsPlan();
        void BeginLoadProgram(string programPath);
        void NewProgramAvailable();
        void BeginSaveTechnologyFile(string filePath);
        
        void SetLock(LockStatusType lockStatus, string password);
        void StartWork();
        void CncReset();
        void BeginPalletExchange(int palletExchangeCommand);
    }
}
