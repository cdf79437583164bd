/*
 * Requests the I/O state and parses the reply into iostatus. After the command id and Ok result,
 * the reply holds a data-valid byte, fixed-size blocks of ints for the digital, analog and
 * thermometer arrays, and the ElenBox flags, bytes and ints in a fixed order. Any overrun or
 * exception sets Succeded to false.
 */
using System;

namespace SMRemoteCom.Commands {
	public class RequestCommandGetIOStatus : RequestCommand {
		private IOStatus iostatus;

		public IOStatus getIOStatus => iostatus;

		/// <summary>
		/// Initial runs before any reply is parsed, and the array lengths on iostatus decide how
		/// many ints each loop below reads.
		/// </summary>
		public RequestCommandGetIOStatus() {
			iostatus.Initial();
		}

		public override byte[] GetRequestPacket() {
			byte[] result = new byte[4]; //Command Id
			long i = 0;
			PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.GetIOStatus);

			return result;
		}

		public override void SetReplay(byte[] packet, long startIndex, long length) {
			long i = startIndex;
			if (length < 8 || packet == null || packet.Length < startIndex + length) {
				Succeded = false;
				return;
			}

			if (!PacketOperations.CheckCommandId(packet, ref i,RemoteCommandType.GetIOStatus )) {
				Succeded = false;
				return;
			}

			PacketOperations.ReadFromPacket(packet, ref i, out int result);
			if (result != (int)RemoteCommandResultType.Ok) {
				Succeded = false;
				return;
			}


			// Every block is preceded by a check that the index has not passed the declared reply
			// end. Reads inside a loop are not checked one by one; only the next check catches an
			// overrun.
			try {
				if (i > startIndex + length)
					throw new Exception();

				iostatus.DataValid = packet[i++] != 0;

				if (i > startIndex + length)
					throw new Exception();
				// The reply carries no element counts, so sender and receiver must agree on each
				// array length.
				for (int j = 0; j < iostatus.DigitalInputsFlags.Length; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					iostatus.DigitalInputsFlags[j] = (uint)result;
				}

				if (i > startIndex + length)
					throw new Exception();
				for (int j = 0; j < iostatus.DigitalOutputsFlags.Length; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					iostatus.DigitalOutputsFlags[j] = (uint)result;
				}

				if (i > startIndex + length)
					throw new Exception();
				for (int j = 0; j < iostatus.AnalogInputs.Length; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					// Analog values are sent as ints scaled by 1000, so 12345 on the wire becomes
					// 12.345.
					iostatus.AnalogInputs[j] = (double)result / 1000;
				}

				if (i > startIndex + length)
					throw new Exception();
				for (int j = 0; j < iostatus.AnalogOutputs.Length; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					iostatus.AnalogOutputs[j] = (double)result / 1000;
				}

				if (i > startIndex + length)
					throw new Exception();
				for (int j = 0; j < iostatus.Thermometers.Length; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					iostatus.Thermometers[j] = (double)result / 1000;
				}


				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out result);
				iostatus.ElenBoxInputsFlags = (uint)result;

				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out result);
				iostatus.ElenBoxOutputsFlags = (uint)result;

				if (i > startIndex + length)
					throw new Exception();
				// These three flags are single bytes, where any non-zero value means true.
				iostatus.ElenBoxTipTouch = packet[i++] != 0;

				if (i > startIndex + length)
					throw new Exception();
				iostatus.ElenBoxBodyTouch = packet[i++] != 0;

				if (i > startIndex + length)
					throw new Exception();
				iostatus.ElenBoxSignalFault = packet[i++] != 0;

				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out result);
				iostatus.ElenBoxCapacitiveValue = (uint)result;

				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out result);
				// The final check after ElenBoxMode rejects a reply whose last field ran past the
				// declared length.
				iostatus.ElenBoxMode = (int)result;


				if (i > startIndex + length)
					throw new Exception();
			} catch {
				Succeded = false;
				return;
			}

			Succeded = true;
		}
	}
}
