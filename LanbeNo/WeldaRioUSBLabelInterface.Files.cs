using System;
using System.IO;
using ZenleZa;

namespace LanbeNo {
    public partial class WeldaRioUSBLabelInterface {
        public virtual uint GetRawLabel(LabelInformation labelInfo, ref RawLabel rawLabel) {
            return ReadRawLabel(_labelFileMap[labelInfo.SerialNumber], ref rawLabel);
        }

        /// <summary>
        /// Reads a .psi file 64 bytes a block, decrypting each block with the XOR chain that the
        /// first block seeds.
        /// </summary>
        public unsafe uint ReadRawLabel(FileInfo psiFile, ref RawLabel rawLabel) {
            byte[] memory = File.ReadAllBytes(psiFile.FullName);
            RawLabel tempRawLabel = new RawLabel();
            _isFirstBlockRead = true;
            for (int block = 0; block < memory.Length / RawLabel.RAWBLOCKSIZE; block++) {
                RaiseUpdateStatus(this, new UpdateStatusEventArgs(StatusCode.DownloadingLabelBlock, block + 1));
                int offset = block * RawLabel.RAWBLOCKSIZE;
                byte[] data = new byte[RawLabel.BLOCKSIZE];
                Array.Copy(memory, offset, data, 0, data.Length);
                int blockAddress = memory[offset + RawLabel.BLOCKSIZE];
                int labelChecksum = memory[offset + RawLabel.BLOCKSIZE + 1];
                DecryptBlock(data, &blockAddress, &labelChecksum);
                _isFirstBlockRead = false;
                tempRawLabel.AddBlock(blockAddress, (byte)labelChecksum, data);
            }
            rawLabel = tempRawLabel;
            return 0;
        }

        /// <summary>
        /// The .rxn file holds the firmware version as text: major.minor, then build and beta
        /// build if any, such as 1.4.2.
        /// </summary>
        public static VersionNumber ReadFirmwareVersion(FileInfo rxnFile) {
            Version version = new Version(File.ReadAllText(rxnFile.FullName).Trim());
            VersionNumber firmwareVersion = new VersionNumber();
            firmwareVersion.MajorVersion = (byte)version.Major;
            firmwareVersion.MinorVersion = (byte)version.Minor;
            firmwareVersion.BuildNumber = (byte)Math.Max(version.Build, 0);
            firmwareVersion.BetaBuild = (byte)Math.Max(version.Revision, 0);
            return firmwareVersion;
        }
    }
}
