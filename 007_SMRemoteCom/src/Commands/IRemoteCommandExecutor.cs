/*
 * Declares what a remote command executor offers against the machine. Queries return status
 * snapshots or the sheets plan, and actions report success as a bool. Properties expose loading,
 * saving and pallet-exchange progress along with readiness flags.
 */
namespace SMRemoteCom.Commands
{
    public interface IRemoteCommandExecutor
    {
        SheetsPlan GetPlan();
        BasicStatus GetBasicStatus();
        MainStatus GetMainStatus();
        bool LoadProgram(string programPath);
        IOStatus GetIOStatus();
        AlarmCodes GetRemoteAlarm();
        bool SaveTechnology(string sFilePath);
        void NewProgramAvailable();
        LoadingStatusType LoadingStatus { get; }
        SaveTechnologyStatusType SavingTechnologyStatus { get; }
        bool ReadyForLoading { get; }

        bool SetLock(LockStatusType lockStatus, string password);

        bool StartWork();
        bool ReadyForStartWork { get; }

        void CncReset();

        PalletExchangeStatusType PalletExchangeStatus { get; }
        bool ReadyForPalletExchange { get; }

        bool PalletExchange(int palletExchangeCommand);
    }
}
