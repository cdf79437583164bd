/*
 * Groups the pallet-exchange commands, which are all sent under the PalletExchange id and told
 * apart by a sub-command byte. Sub-command 1 starts an exchange with an integer argument, 2 reads
 * the exchange status, and 3 reads whether the machine is ready. The abstract base validates the
 * shared reply header. It then passes the bytes that follow to DataReadHandler, where each
 * subclass decodes its own payload and sets Succeded.
 */
using System;

namespace SMRemoteCom.Commands
{
    public abstract class RequestCommandPalletExchangeHandling : RequestCommand
    {
        public override void SetReplay(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            if ((length < 8) || (packet == null) || (packet.Length < startIndex + length))
            {
                Succeded = false;
                return;
            }
            if (!PacketOperations.CheckCommandId(packet, ref index, RemoteCommandType.PalletExchange))
            {
                Succeded = false;
                return;
            }
            int n;
            PacketOperations.ReadFromPacket(packet, ref index, out n);
            if (n != 0)
            {
                Succeded = false;
                return;
            }

            // The remaining length is what is left of the slice after the header, so handlers see
            // only their payload.
            DataReadHandler(packet, index, length - (index - startIndex));
        }

        protected abstract void DataReadHandler(byte[] packet, long startIndex, long length);
    }


    public class RequestCommandPalletExchange : RequestCommandPalletExchangeHandling
    {
        private int palletExchangeCommand;

        public RequestCommandPalletExchange(int palletExchangeCommand) 
        {
            this.palletExchangeCommand = palletExchangeCommand;
        }

        public override byte[] GetRequestPacket()
        {
            // The packet is nine bytes: 4 for the id, 1 for the sub-command and 4 for the exchange
            // argument, which is sent as given.
            var result = new byte[9];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.PalletExchange);
            result[index++] = 1;
            PacketOperations.WriteInPacket(result, ref index, palletExchangeCommand);
            return result;
        }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            // The exchange request returns no payload, so a valid header is enough for success.
            Succeded = true;
        }
    }

    public class RequestCommandGetPalletExchangeStatus : RequestCommandPalletExchangeHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.PalletExchange);
            // Sub-command 2 asks for the exchange status.
            result[index++] = 2;
            return result;
        }

        public PalletExchangeStatusType PalletExchangeStatus { get; private set; }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            // An empty payload fails. Otherwise a single integer is read and cast to
            // PalletExchangeStatusType without a range check, and any read exception is reported
            // as failure.
            if (length <= 0)
            {
                Succeded = false;
                return;
            }
            try
            {
                if (index > startIndex + length)
                    throw new Exception();
                int n;
                PacketOperations.ReadFromPacket(packet, ref index, out n);
                PalletExchangeStatus = (PalletExchangeStatusType)n;
            }
            catch
            {
                Succeded = false;
                return;
            }
            Succeded = true;
        }        
    }

    public class RequestCommandGetReadyForPalletExchange : RequestCommandPalletExchangeHandling
    {
        public override byte[] GetRequestPacket()
        {
            var result = new byte[5];
            long index = 0;
            PacketOperations.WriteInPacket(result, ref index, (int)RemoteCommandType.PalletExchange);
            // Sub-command 3 asks whether the machine is ready for a pallet exchange.
            result[index++] = 3;
            return result;
        }

        public bool ReadyForPalletExchange { get; private set; }

        protected override void DataReadHandler(byte[] packet, long startIndex, long length)
        {
            long index = startIndex;
            if (length <= 0)
            {
                Succeded = false;
                return;
            }
            try
            {
                if (index > startIndex + length)
                    throw new Exception();
                // Readiness is one byte, and any non-zero value means ready.
                ReadyForPalletExchange = packet[index++] > 0;
            }
            catch
            {
                Succeded = false;
                return;
            }
            Succeded = true;
        }
    }    
}
