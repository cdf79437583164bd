/*
 * Requests the alarm state and parses the reply into alarmCodes. After the command id and an Ok
 * result, the reply holds a data-valid byte and an int stored as AlarmCN. Then come three
 * count-prefixed int lists, read in order as Emergencies, Alarms and Warnings. Any parse error or
 * overrun sets Succeded to false.
 */
using System;

namespace SMRemoteCom.Commands {
	public class RequestCommandGetAlarm : RequestCommand {
		private AlarmCodes alarmCodes;

		public AlarmCodes getAlarm => alarmCodes;

		public RequestCommandGetAlarm() {
			alarmCodes.Initial();
		}

		public override byte[] GetRequestPacket() {
			byte[] result = new byte[4]; //Command Id
			long i = 0;
			PacketOperations.WriteInPacket(result, ref i, (int)RemoteCommandType.GetAlarm);

			return result;
		}

		public override void SetReplay(byte[] packet, long startIndex, long length) {
			long i = startIndex;
			if (length < 8 || packet == null || packet.Length < startIndex + length) {
				Succeded = false;
				return;
			}

			if (!PacketOperations.CheckCommandId(packet, ref i, RemoteCommandType.GetAlarm)) {
				Succeded = false;
				return;
			}

			PacketOperations.ReadFromPacket(packet, ref i, out int result);
			if (result != (int)RemoteCommandResultType.Ok) {
				Succeded = false;
				return;
			}

			// The lists are cleared before parsing, so a reply that fails part-way can leave them
			// partly filled even though Succeded is false.
			try {
				alarmCodes.Emergencies.Clear();
				alarmCodes.Alarms.Clear();
				alarmCodes.Warnings.Clear();


				// Each check catches a read that has already run past the declared reply end. An
				// index exception from packet[i++] is caught by the same handler.
				if (i > startIndex + length)
					throw new Exception();
				alarmCodes.DataValid = packet[i++] != 0;

				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out result);
				alarmCodes.AlarmCN = (uint)result;


				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out int nCollaborazione);

				// Each count is followed by that many ints, so a count of 2 consumes 8 more bytes.
				// A count of zero or below reads nothing.
				for (int j = 0; j < nCollaborazione; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					alarmCodes.Emergencies.Add((uint)result);
				}


				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out int nAlarm);

				for (int j = 0; j < nAlarm; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					alarmCodes.Alarms.Add((uint)result);
				}


				if (i > startIndex + length)
					throw new Exception();
				PacketOperations.ReadFromPacket(packet, ref i, out int nWarning);

				for (int j = 0; j < nWarning; j++) {
					PacketOperations.ReadFromPacket(packet, ref i, out result);
					alarmCodes.Warnings.Add((uint)result);
				}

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
