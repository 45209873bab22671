namespace App.Cryptography {
    using System;
    
    
    internal sealed class SftpSession : SshServerConnection, FileOperationHandler {
        
        private int maxVersion;
        
        private int protocolVersion;
        
        private IFileServer fileServer = null;

        protected internal string rootPath = "";

        private bool sending = false;

        private byte[] lengthBuffer = new byte[4];

        private int lengthBytesRead = 0;

        private int packetLength = 0;

        private byte[] packetBuffer = new byte[4096];

        private int packetBytesRead = 0;

        private int readState = 0;

        private bool processing = false;

        private string languageTag = "";

        private string lastPath = "";

        private string namePrefix = "";

        private byte[] packetData = IEngineBase.a;

        private string localRoot = "";
        
        private System.Collections.Hashtable handles = new System.Collections.Hashtable();
        
        private int handleCounter = 0;
        
        private string[] filters = EmptyStrings;

        private string basePath = "";
        
        private string userName = "";
        
        private string errorDetail = "";
        
        private bool filtersChanged = false;
        
        private bool restrictToBase = false;
        
        private bool allowWrite = true;
        
        private bool directoryOpenDefault = true;
        
        private int batchSize = 200;

        private static string[] EmptyStrings;

        internal SftpSession(object owner, System.Net.Sockets.Socket socket, string connectionId) : 
                base(owner, socket, connectionId) {
            if (((owner != null) 
                        && (owner is IFileServer))) {
                fileServer = ((IFileServer)(owner));
            }
            S(100, 1);
        }
        
        public void SetMaxVersion(int version) {
            maxVersion = version;
        }
        
        public int GetLocalIdentification() {
            return protocolVersion;
        }
        
        public string GetKeyExchangeAlgorithms() {
            return rootPath;
        }
        
        public void SetRootPath(string path) {
            rootPath = path;
        }

        public string GetLastPath() {
            return lastPath;
        }

        public void SetLastPath(string path) {
            lastPath = path;
        }

        public byte[] GetAddress() {
            return packetData;
        }

        public void SetPacketData(byte[] data) {
            SetPacketSegment(data, 0, ((data != null) 
                            ? data.Length : 0));
        }

        public void SetPacketSegment(byte[] data, int offset, int length) {
            if (((data == null) 
                        || (length == 0))) {
                packetData = IEngineBase.a;
            }
            else {
                packetData = ByteBufferHelper.T(data, offset, length);
            }
        }
        
        public string[] GetFilters() {
            return filters;
        }
        
        public void SetFilters(string[] values) {
            filtersChanged = true;
            filters = ((values != null) 
                        ? values : EmptyStrings);
        }
        
        public string GetCompressionAlgorithms() {
            return localRoot;
        }
        
        public void SetHostKeyAlgorithms(string path) {
            if ((path.Length > 0)) {
                LocalFileInfo file = new LocalFileInfo(path);
                try {
                    path = file.v();
                    if (((path.EndsWith(@"\") 
                                || path.EndsWith("/")) 
                                && (path.Length > 1))) {
                        path = ByteBufferHelper.C(path, 0, (path.Length - 1));
                    }

                }
                catch (System.IO.IOException ex) {
                    throw new SshException(ex);
                }
            }
            localRoot = path;
        }
        
        public bool GetKeepAliveCountMax() {
            return (localRoot.Length > 0);
        }
        
        public bool IsSftpFileLogging() {
            return restrictToBase;
        }
        
        public void SetRestrictToBase(bool value) {
            restrictToBase = value;
        }
        
        public bool GetAllowWrite() {
            return allowWrite;
        }
        
        public void SetAllowWrite(bool value) {
            allowWrite = value;
        }
        
        public string GetBasePath() {
            return basePath;
        }
        
        public void SetBasePath(string path) {
            basePath = FileHelpers.CombinePath("/", path, true);
        }
        
        private string NextHandleId() {
            object temp_lock = zs;
            lock (temp_lock) {

                return (++handleCounter).ToString();
            }
        }
        
        public string GetUserName() {
            return userName;
        }
        
        public void SetBanner(string name) {
            userName = name;
        }
        
        public string GetNamePrefix() {
            return namePrefix;
        }
        
        public void SetNamePrefix(string prefix) {
            namePrefix = prefix;
        }
        
        public int GetBatchSize() {
            return batchSize;
        }
        
        public void SetBatchSize(int size) {
            batchSize = size;
        }
        
        public string GetErrorDetail() {
            return errorDetail;
        }
        
        public void SetCompressionAlgorithms(string detail) {
            errorDetail = detail;
        }
        
        public override bool IsOpen() {
            return fileServer.iV();
        }
        
        private void SendReply(SftpPacket packet) {
            object temp_lock = zs;
            lock (temp_lock) {
 
                while(sending) {
                    qD();
                }
    
                if (!(this.IsKeyExchangeComplete()))
                {
                    while(!(this.IsKeyExchangeComplete()))
                    {
                        qD();
                    }
                }
    
                sending = true;
            }

            try {
                packet.R(0, (packet.N() - 4));
                SendChannelWindowed(ResolveTarget(), packet.b(), 0, packet.N());
            }
            finally {
                this.LogPacket(packet, true);
                object temp_lock_2 = zs;
                lock (temp_lock_2) {
                    sending = false;
                    ThreadHelper.t(zs);
                }
            }
        }
        
        protected internal ISubsystemHandler ResolveTarget() {
            if (((rootPath == null) 
                        || (rootPath.Length == 0))) {
                return null;
            }
            return fileServer.Xh(rootPath);
        }
        
        protected internal byte ReadPacketType(SftpPacket packet) {
            return packet.v(0);
        }
        
        private SftpPacket CreatePacket(byte type) {
            SftpPacket packet = new SftpPacket();
            packet.vq(0);
            packet.k(type);
            return packet;
        }
        
        private string[] ReadStrings(SftpPacket packet) {
            int count = 0;
            for (int offset = packet.p(); (offset < packet.N()); count++) {
                int length = packet.j(offset);
                offset = (offset + (4 + length));
            }
            string[] result = new string[count];
            for (int index = 0; (index < count); index++) {
                result[index] = packet.vd("UTF-8");
            }
            return result;
        }
        
        private void SendStatus(int requestId, int status) {
            if ((errorDetail.Length == 0)) {
                errorDetail = FileHelpers.GetErrorMessage(status);
            }
            SftpPacket reply = this.CreatePacket(101);
            reply.vq(requestId);
            reply.vq(status);
            reply.D(errorDetail, "UTF-8");
            errorDetail = "";
            reply.vB(languageTag);
            SendReply(reply);
        }
        
        private void WriteName(SftpPacket packet, SftpFileAttributes attributes, string longName, string name) {
            packet.D(name, "UTF-8");
            string text;
            if ((protocolVersion <= 3)) {
                if ((longName.Length > 0)) {
                    packet.D(longName, "UTF-8");
                }
                else {
                    text = name;
                    if ((attributes != null)) {
                        text = (attributes.GetModeString() + " 1");
                        text = (text + (" " 
                                    + ((attributes.GetOwnerName().Length > 0) 
                                        ? attributes.GetOwnerName() : "0")));
                        text = (text + (" " 
                                    + ((attributes.GetGroupName().Length > 0) 
                                        ? attributes.GetGroupName() : "0")));
                        text = (text + (" " + attributes.GetAccessTime()));
                        string prefix = text;
                        string[] parts = new string[5];
                        parts[0] = prefix;
                        parts[1] = " ";
                        parts[2] = DateFormatter.F(new System.DateTime(TimeUtils.y(attributes.GetAllocatedSize())), "MMM d HH:mm");
                        parts[3] = " ";
                        parts[4] = name;
                        text = string.Concat(parts);
                    }

                    packet.D(text, "UTF-8");
                }

            }

            if ((attributes == null)) {
                attributes = new SftpFileAttributes();
            }
            attributes.WriteAttributes(packet, protocolVersion);
        }
        
        private void NormalizeAttributes(SftpFileAttributes attributes) {
            attributes.SetFlags(4799);
            if ((protocolVersion <= 3)) {
                if ((attributes.GetFileType() == 2)) {
                    attributes.SetPermissions((attributes.GetPermissions() | 16384));
                }

                if ((attributes.GetFileType() == 1)) {
                    attributes.SetPermissions((attributes.GetPermissions() | 32768));
                }

                if ((attributes.GetFileType() == 3)) {
                    attributes.SetPermissions((attributes.GetPermissions() | 40960));
                }

            }

        }
        
        public void LogPacket(SftpPacket packet, bool outgoing) {
            if ((GetLogLevel() > 1)) {
                R(GetLogLevel(), SftpClient.FormatPacketForLog(packet, outgoing, (GetLogLevel() > 2), base.IsSftpFileLogging()), "Info");
            }
        }
        
        protected internal void ProcessPacket2(SftpPacket packet) {
            object temp_lock = zs;
            while(true) {
                bool lockTaken=false;
                try {
                    System.Threading.Monitor.Enter(temp_lock, ref lockTaken);

                    if ((processing == false)) {
                        processing = true;
                        break;
                    }

                }
                finally {
                    if (lockTaken) System.Threading.Monitor.Exit(temp_lock);
                }
                qD();
            }

            lastPath = "";
            try  {
                this.LogPacket(packet, false);
                switch (ReadPacketType(packet)) {
                    case 1:
                        HandleInit(packet);
                        break;
                    case 16:
                        HandleOpenEntry(packet);
                        break;
                    case 11:
                        HandleOpenDirectory(packet);
                        break;
                    case 12:
                        HandleReadDirectory(packet);
                        break;
                    case 4:
                        HandleClose(packet);
                        break;
                    case 7:
                    case 8:
                    case 17:
                        HandleOpenFile(packet);
                        break;
                    case 13:
                        HandleDeleteFile(packet);
                        break;
                    case 18:
                        HandleRename(packet);
                        break;
                    case 15:
                        HandleRemoveDirectory(packet);
                        break;
                    case 14:
                        HandleMakeDirectory(packet);
                        break;
                    case 9:
                    case 10:
                        HandleSetEntryAttributes(packet);
                        break;
                    case 3:
                        HandleOpenWithAttributes(packet);
                        break;
                    case 5:
                        this.GetMessageType(packet);
                        break;
                    case 6:
                        HandleWrite(packet);
                        break;
                    case 200:
                        HandleExtendedRequest(packet);
                        break;
                    default:
                        LogInfo((@"Received unsupported SFTP packet type: " + (ReadPacketType(packet) + ".")));
                        SendStatus(packet.E(), 8);
                        break;
                }
            }
            finally {
                object temp_lock_2 = zs;
                lock (temp_lock_2) {
                    processing = false;
                }
            }
        }
        
        protected internal void HandleInit(SftpPacket packet) {
            int version = packet.E();
            protocolVersion = System.Math.Min(((version > 0) 
                            ? version : 1), maxVersion);
            LogInfo((@"Negotiated SFTP protocol draft version: " + protocolVersion));
            packet = this.CreatePacket(2);
            packet.vq(protocolVersion);
            if (((fileServer != null) 
                        && (protocolVersion > 3))) {
                packet.vB("newline");
                packet.vB(fileServer.s());
            }

            SendReply(packet);
        }
        
        protected internal void HandleOpenEntry(SftpPacket packet) {
            string[] composePath;
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            int control = 1;
            composePath = EmptyStrings;
            if ((packet.D() > 0)) {
                control = packet.o();
            }

            if ((packet.D() > 0)) {
                composePath = this.ReadStrings(packet);
            }

            int[] status;
            string[] resolved;
            SftpFileAttributes attributes;
            SftpPacket reply;
            int[] statusInit = new int[1];
            status = statusInit;
            string[] resolvedInit = new string[1];
            resolvedInit[0] = "";
            resolved = resolvedInit;
            attributes = new SftpFileAttributes();
            this.ResolveAndOpen(path, control, composePath, resolved, status);
            if ((status[0] == 0)) {
                SetFileAttributes(resolved[0], false, 0, attributes, status);
                if (((control == 3) 
                            && (status[0] != 0))) {
                    SendStatus(requestId, 2);
                }
                else {
                    reply = this.CreatePacket(104);
                    reply.vq(requestId);
                    reply.vq(1);
                    WriteName(reply, attributes, namePrefix, resolved[0]);
                    SendReply(reply);
                }

            }
            else {
                SendStatus(requestId, status[0]);
            }
        }

        protected internal void HandleOpenDirectory(SftpPacket packet) {
            string[] handleId;
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            int[] status;
            SftpPacket reply;
            string[] handleInit = new string[1];
            handleInit[0] = "";
            handleId = handleInit;
            int[] statusInit = new int[1];
            status = statusInit;
            this.OpenDirectory(path, handleId, status);
            if ((status[0] == 0)) {
                reply = this.CreatePacket(102);
                reply.vq(requestId);
                reply.vB(handleId[0]);
                SendReply(reply);
            }
            else {
                SendStatus(requestId, status[0]);
            }
        }

        protected internal void HandleClose(SftpPacket packet) {
            int requestId = packet.E();
            string handleId = packet.Q();
            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            this.CloseHandle(handleId, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleReadDirectory(SftpPacket packet) {
            int requestId = packet.E();
            string handleId = packet.Q();
            int[] status;
            string[] name;
            SftpFileAttributes[] attributes;
            string[] names;
            string[] longNames;
            int count;
            int index;
            SftpPacket reply;
            int[] statusInit = new int[1];
            status = statusInit;
            string[] nameInit = new string[1];
            nameInit[0] = "";
            name = nameInit;
            attributes = new SftpFileAttributes[batchSize];
            names = new string[batchSize];
            longNames = new string[batchSize];
            count = batchSize;
            index = 0;
            while ((index < batchSize)) {
                attributes[index] = new SftpFileAttributes();
                SetHandleAttributes(handleId, name, attributes[index], status);
                names[index] = name[0];
                longNames[index] = namePrefix;
                if (((status[0] == 1) 
                            || (status[0] == 9))) {
                    count = index;
                    break;
                }

                index = (index + 1);
            }

            if ((count > 0)) {
                reply = this.CreatePacket(104);
                reply.vq(requestId);
                reply.vq(count);
                index = 0;
                while ((index < count)) {
                    WriteName(reply, attributes[index], longNames[index], names[index]);
                    index = (index + 1);
                }

                SendReply(reply);
            }
            else {
                SendStatus(requestId, status[0]);
            }
        }

        protected internal void HandleOpenFile(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            int flags = 0xFFFF;
            if ((protocolVersion > 3)) {
                flags = packet.E();
            }

            bool byHandle;
            int[] status;
            SftpFileAttributes attributes;
            SftpPacket reply;
            byHandle = (ReadPacketType(packet) == 8);
            int[] statusInit = new int[1];
            status = statusInit;
            attributes = new SftpFileAttributes();
            SetFileAttributes(path, byHandle, flags, attributes, status);
            if ((status[0] == 0)) {
                reply = this.CreatePacket(105);
                reply.vq(requestId);
                attributes.WriteAttributes(reply, protocolVersion);
                SendReply(reply);
            }
            else {
                SendStatus(requestId, status[0]);
            }
        }

        protected internal void HandleSetEntryAttributes(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            bool byHandle = (ReadPacketType(packet) == 10);
            SftpFileAttributes attributes = new SftpFileAttributes(packet, protocolVersion);
            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            SetEntryAttributes(path, byHandle, attributes, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleMakeDirectory(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            SftpFileAttributes attributes = new SftpFileAttributes(packet, protocolVersion);
            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            CreateDirectory(path, attributes, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleRename(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            string newPath = packet.vd("UTF-8");
            int flags = 0;
            if ((protocolVersion > 3)) {
                flags = packet.E();
            }

            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            RenameEntry(path, newPath, flags, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleDeleteFile(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            DeleteFile(path, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleRemoveDirectory(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            RemoveDirectory(path, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleOpenWithAttributes(SftpPacket packet) {
            int requestId = packet.E();
            string path = packet.vd("UTF-8");
            int access = 0;
            int flags;
            SftpFileAttributes attributes;
            int[] status;
            string[] handleId;
            SftpPacket reply;
            if ((protocolVersion >= 5)) {
                access = packet.E();
            }

            flags = packet.E();
            attributes = new SftpFileAttributes(packet, protocolVersion);
            int[] statusInit = new int[1];
            status = statusInit;
            string[] handleInit = new string[1];
            handleInit[0] = "";
            handleId = handleInit;
            OpenFile(path, access, flags, attributes, handleId, status);
            if ((status[0] == 0)) {
                reply = this.CreatePacket(102);
                reply.vq(requestId);
                reply.vB(handleId[0]);
                SendReply(reply);
            }
            else {
                SendStatus(requestId, status[0]);
            }
        }

        protected internal void GetMessageType(SftpPacket packet) {
            int requestId = packet.E();
            string handleId = packet.Q();
            long offset = packet.K();
            int length = packet.E();
            int[] status;
            byte[] buffer;
            int bytesRead;
            SftpPacket reply;
            int[] statusInit = new int[1];
            status = statusInit;
            if ((length < 0)) {
                SendStatus(requestId, 5);
                return;
            }
            // A read may return fewer bytes than asked, so a longer request is cut to 262144
            // bytes, the MaxPacketLength that SftpSession2 also applies to reads.
            if ((length > 262144)) {
                length = 262144;
            }
            buffer = new byte[length];
            bytesRead = this.ReadFileData(handleId, offset, length, buffer, status);
            if ((status[0] == 0)) {
                reply = this.CreatePacket(103);
                reply.vq(requestId);
                reply.R(buffer, 0, bytesRead);
                SendReply(reply);
            }
            else {
                SendStatus(requestId, status[0]);
            }
        }

        protected internal void HandleWrite(SftpPacket packet) {
            int requestId = packet.E();
            string handleId = packet.Q();
            long offset = packet.K();
            byte[] data = packet.W();
            int[] status;
            int[] statusInit = new int[1];
            status = statusInit;
            WriteFileData(handleId, data, offset, status);
            SendStatus(requestId, status[0]);
        }
        
        protected internal void HandleExtendedRequest(SftpPacket packet) {
            int requestId = packet.E();
            string request = packet.Q();
            SftpPacket reply = null;
            if (((request.Equals("check-file-handle") 
                        || (request.Equals("check-file-name") 
                            || (request.Equals("md5-hash-handle") 
                                || request.Equals("md5-hash")))) 
                        == false)) {
                SendStatus(requestId, 8);
                return;
            }

            string algorithm = "";
            string target = packet.Q();
            string filePath = "";
            bool isMd5 = (request.Equals("md5-hash-handle") 
                        || request.Equals("md5-hash"));
            bool byHandle = (request.Equals("check-file-handle") 
                        || request.Equals("md5-hash-handle"));
            long fileSize = 0;
            FileHandle handle = null;
            if (byHandle) {
                handle = FindHandle(target);
                if ((handle == null)) {
                    SendStatus(requestId, 9);
                    return;
                }
                if ((handle.IsRegularFile() == true)) {
                    SendStatus(requestId, 24);
                    return;
                }
                filePath = handle.GetDirectoryPath();
                fileSize = new LocalFileInfo(filePath).j();
            }
            else {
                filePath = ResolveFullPath(target);
                LocalFileInfo file = new LocalFileInfo(filePath);

                if (file.E()) {
                    SendStatus(requestId, 24);
                    return;
                }
                if ( !file.s() ) {
                    SendStatus(requestId, 10);
                    return;
                }
                fileSize = file.j();
            }

            if (isMd5) {
                algorithm = "md5";
            }
            else {
                string[] proposed = ByteBufferHelper.j(packet.Q(), ",");
                for (int index = 0; (index < proposed.Length); index++) {
                    if (("sha256" + (",sha224" + (",sha384" + (",sha512" + (",sha1" + ",md5"))))).IndexOf(proposed[index]) >= 0) {
                        algorithm = proposed[index];
                        break;
                    }

                }

            }

            if ((algorithm.Length == 0)) {
                errorDetail = "Unsupported hash algorithms proposed. Supported hash algorithms: " + "sha256,sha224,sha384,sha512,sha1,md5";
                SendStatus(requestId, 4);
                return;
            }
            long startOffset = packet.K();
            long length = packet.K();
            if ((length == 0)) length = (fileSize - startOffset);
            if (((startOffset + length) 
                        > fileSize)) {
                errorDetail = "Hash data more than file size.";
                SendStatus(requestId, 4);
                return;
            }
            HashCalculator hash = new HashCalculator();
            if (isMd5) {
                string quickCheckHash = packet.Q();
                if ((fileSize == 0)) {
                    SendStatus(requestId, 8);
                    return;
                }
                int quickCheckLength = ((fileSize 
                            < 2048) 
                            ? ((int)(fileSize)) : 2048);
                try {
                    hash.H(FileHelpers.ComputeHash(filePath, 0, quickCheckLength, algorithm));
                }
                catch (System.Exception) {
                }

                if (quickCheckHash.Equals(hash.B())) {
                    try {
                        hash.u(FileHelpers.ComputeHash(filePath, startOffset, length, algorithm));
                    }
                    catch (System.Exception) {
                    }

                }
                else {
                    hash.v();
                }

                reply = this.CreatePacket(201);
                reply.vq(requestId);
                reply.vB("md5-hash");
                reply.vB(hash.B());
            }
            else {
                int blockSize = packet.E();
                try {
                    int blockCount = ((blockSize == 0) 
                                ? 1 : ((int)(((length 
                                    + (blockSize - 1)) 
                                    / blockSize))));
                    for (int index = 0; (index < blockCount); index++) {
                        if ((index == (blockCount - 1))) {
                            hash.H(FileHelpers.ComputeHash(filePath, (startOffset + (((long)index) * blockSize)), (length - (((long)index) * blockSize)), algorithm));
                        }
                        else {
                            hash.H(FileHelpers.ComputeHash(filePath, (startOffset + (((long)index) * blockSize)), blockSize, algorithm));
                        }

                    }

                }
                catch (System.Exception) {
                }

                reply = this.CreatePacket(201);
                reply.vq(requestId);
                reply.vB(algorithm);
                reply.W(hash.j());
            }

            SendReply(reply);
        }
        
        protected internal override ISubsystemHandler CreateChannelInstance(SshSessionBase session, string channelType, string name) {
            if (ByteBufferHelper.EW(rootPath)) {
                return base.CreateChannelInstance(session, channelType, name);
            }

            SftpSession2 channel = new SftpSession2(session, channelType, name);
            channel.SetReadBufferSize(4096);
            channel.SetMaxVersion(maxVersion);
            channel.SetContentEncodingBytes(ByteBufferHelper.EQ(fileServer.s()));
            return channel;
        }
        
        protected internal override void OnChannelClosed(ISubsystemHandler channel) {
            if (ByteBufferHelper.R(rootPath, channel.N())) {
                rootPath = "";
            }

            base.OnChannelClosed(channel);
        }
        
        protected internal override void OnChannelData(ISubsystemHandler channel, SftpPacket packet) {
            if (rootPath.Equals(channel.N())) {
                ReceiveData(packet.W());
                return;
            }

            base.OnChannelData(channel, packet);
        }
        
        private int CopyBytes(byte[] source, int sourceOffset, byte[] target, int targetOffset, int count) {
            count = System.Math.Min((source.Length - sourceOffset), count);
            ArrayHelper.N(source, sourceOffset, target, targetOffset, count);
            return count;
        }
        
        protected internal void ReceiveData(byte[] data) {
            ParsePackets(data);
        }
        
        protected internal void ParsePackets(byte[] data) {
            int remaining = data.Length;
            int offset = 0;
            int count = 0;
            while((remaining > 0)){
                if ((readState == 0)) {
                    count = System.Math.Min(remaining, (4 - lengthBytesRead));
                    offset = (offset + this.CopyBytes(data, offset, lengthBuffer, lengthBytesRead, count));
                    lengthBytesRead = (lengthBytesRead + count);
                    remaining = (remaining - count);
                    if ((lengthBytesRead < 4)) {
                        continue;
                    }

                    packetLength = ByteBufferHelper.pe(lengthBuffer, 0);
                    if ((packetLength < 0)) {
                        lengthBytesRead = 0;
                        throw new SshException(2003, "Invalid SFTP packet length.");
                    }
                    if ((packetLength > packetBuffer.Length)) {
                        packetBuffer = new byte[packetLength];
                    }

                    packetBytesRead = 0;
                    readState = 1;
                    continue;
                }

                count = System.Math.Min(remaining, (packetLength - packetBytesRead));
                offset = (offset + this.CopyBytes(data, offset, packetBuffer, packetBytesRead, count));
                packetBytesRead = (packetBytesRead + count);
                remaining = (remaining - count);
                if ((packetBytesRead == packetLength)) {
                    SftpPacket packet = new SftpPacket(packetBuffer, 0, packetLength);
                    packet.o();
                    lengthBytesRead = 0;
                    readState = 0;
                    ProcessPacket2(packet);
                }

            }

        }
        
        private void AddHandle(FileHandle handle) {
            object temp_lock = zs;
            lock (temp_lock) {
                handle.SetName(this.NextHandleId());
                ThreadHelper.t(handles, handle.GetName(), handle);
            }
        }
        
        private void RegisterHandle(FileHandle handle, string handleId) {
            object temp_lock = zs;
            lock (temp_lock) {
                handle.SetName(handleId);
                ThreadHelper.t(handles, handle.GetName(), handle);
            }
        }

        protected internal FileHandle FindHandle(string handleId) {

            return ((FileHandle)(ThreadHelper.n(handles, handleId)));
        }
        
        private void RemoveHandle(FileHandle handle) {
            handles.Remove(handle.GetName());
        }
        
        private void CloseAllHandles() {
            object temp_lock = zs;
            lock (temp_lock) {
                System.Collections.IEnumerator keys = ThreadHelper.r(handles);
                try {
                    while (keys.MoveNext()) {
                        string key = ((string)(keys.Current));
                        FileHandle handle = ((FileHandle)(ThreadHelper.n(handles, key)));
                        handle.Close();
                    }

                }
                catch (System.Exception) {
                }

                handles.Clear();
            }
        }

        protected internal string ResolvePath(string path) {
            if ( !(FileHelpers.IsRooted(path))) {
                path = FileHelpers.CombinePath(GetBasePath(), path, true);
            }

            if ((restrictToBase && FileHelpers.IsOutsideRoot(path, GetBasePath()))) {
                path = GetBasePath();
            }

            return FileHelpers.NormalizePath(path);
        }
        
        protected internal string ResolveFullPath(string path) {
            if ( !(FileHelpers.IsRooted(path))) {
                path = FileHelpers.CombinePath(GetBasePath(), path, true);
            }

            if ((restrictToBase && FileHelpers.IsOutsideRoot(path, GetBasePath()))) {
                path = GetBasePath();
            }

            return FileHelpers.GetCanonicalPath(GetCompressionAlgorithms(), path);
        }
        
        public override void HandleError(SshException error) {
            if ((fileServer != null)) {
                fileServer.Y(GetConnectionId(), error.c(), error.G());
            }
        }
        
        public override void OnLogMessage(int code, string message) {
            CloseAllHandles();
            base.OnLogMessage(code, message);
        }
        
        protected internal override void ReportAuthResult(string user, string service, string method, string data, bool[] accept, bool[] partialSuccess, string[] availableMethods, string message) {
            string[] homeDirectory;
            string[] homeInit = new string[1];
            homeInit[0] = "";
            homeDirectory = homeInit;
            if ((fileServer != null)) {
                fileServer.N(GetConnectionId(), user, service, method, data, accept, partialSuccess, availableMethods, homeDirectory, message);
            }

            if (accept[0]) {
                this.SetBasePath(homeDirectory[0]);
                this.SetBanner(user);
            }

        }

        public void ResolveAndOpen(string path, int control, string[] composePath, string[] resolved, int[] status) {
            path = this.ResolvePath(FileHelpers.CombinePaths(path, composePath));
            resolved[0] = path;
            this.ForwardOpenRequest(this.GetConnectionId(), this.GetUserName(), path, control, resolved, status);
        }
        
        public void SetFileAttributes(string path, bool byHandle, int flags, SftpFileAttributes attributes, int[] status) {
            string resolvedPath = null;
            FileHandle handle;
            string localPath;
            if (byHandle) {
                handle = this.FindHandle(path);
                if ((handle == null)) {
                    status[0] = 9;
                    return;
                }

                resolvedPath = handle.GetFullPath();
            }
            else {
                resolvedPath = this.ResolvePath(path);
            }

            if (this.GetKeepAliveCountMax()) {
                try {
                    localPath = this.ResolveFullPath(resolvedPath);
                    if ( !(FileHelpers.ApplyAttributes(localPath, attributes, this.protocolVersion, this.allowWrite))) {
                        status[0] = 2;
                    }

                }
                catch (SshException error) {
                    status[0] = 2;
                    this.HandleError(error);
                }

            }

            this.namePrefix = "";
            this.ForwardStatRequest(this.GetConnectionId(), this.GetUserName(), resolvedPath, flags, attributes, status);
            this.NormalizeAttributes(attributes);
        }
        
        public void SetEntryAttributes(string path, bool byHandle, SftpFileAttributes attributes, int[] status) {
            string resolvedPath = null;
            FileHandle handle;
            if (byHandle) {
                handle = this.FindHandle(path);
                if ((handle == null)) {
                    status[0] = 9;
                    return;
                }

                if ( !(handle.IsClosed())) {
                    handle.SetInfo(attributes);
                    return;
                }

                resolvedPath = handle.GetFullPath();
            }
            else {
                resolvedPath = this.ResolvePath(path);
            }

            this.ForwardHandleRequest(this.GetConnectionId(), this.GetUserName(), resolvedPath, attributes, true, status);
            if ((status[0] != 0)) {
                return;
            }

            this.ApplyLocalAttributes(attributes, status, resolvedPath);
            this.ForwardHandleRequest(this.GetConnectionId(), this.GetUserName(), resolvedPath, attributes, false, status);
        }
        
        private void ApplyLocalAttributes(SftpFileAttributes attributes, int[] status, string path) {
            if (this.GetKeepAliveCountMax()) {
                try {
                    string localPath = this.ResolveFullPath(path);
                    FileHelpers.SetModificationTime(localPath, attributes);
                }
                catch (SshException error) {
                    status[0] = 2;
                    this.HandleError(error);
                }
                catch (System.Exception ex) {
                    status[0] = 4;
                    string message = ex.ToString();
                    this.HandleError(new SshException(2003, message));
                }

            }

        }
        
        public void CreateDirectory(string path, SftpFileAttributes attributes, int[] status) {
            path = this.ResolvePath(path);
            this.ForwardAttributesRequest(this.GetConnectionId(), this.GetUserName(), path, attributes, true, status);
            if ((status[0] != 0)) {
                return;
            }

            if (this.GetKeepAliveCountMax()) {
                try {
                    string localPath = this.ResolveFullPath(path);
                    LocalFileInfo directory = new LocalFileInfo(localPath);
                    directory.G(true);
                    this.SetEntryAttributes(path, false, attributes, status);
                }
                catch (System.Exception ex) {
                    string message = ("Could not create directory \"" + (path + ("\": " + SshException.Q(ex))));
                    status[0] = 2;
                    this.q(2002, message);
                }

            }

            this.ForwardAttributesRequest(this.GetConnectionId(), this.GetUserName(), path, attributes, false, status);
        }
        
        public void RemoveDirectory(string path, int[] status) {
            path = this.ResolvePath(path);
            this.ForwardListDirectoryRequest(this.GetConnectionId(), this.GetUserName(), path, true, status);
            if ((status[0] != 0)) {
                return;
            }

            if (this.GetKeepAliveCountMax()) {
                try {
                    string localPath = this.ResolveFullPath(path);
                    LocalFileInfo directory = new LocalFileInfo(localPath);
                    if ((directory.A() == false)) {
                        status[0] = 22;
                    }
    
                }
                catch (SshException error) {
                    status[0] = 2;
                    this.HandleError(error);
                }
            }

            this.ForwardListDirectoryRequest(this.GetConnectionId(), this.GetUserName(), path, false, status);
        }

        public void OpenDirectory(string path, string[] handleId, int[] status) {
            FileHandle directory;
            string localPath;
            string message;
            try {
                path = this.ResolvePath(path);
                SetFilters(EmptyStrings);
                ForwardRealPathRequest(this.GetConnectionId(), this.GetUserName(), path, true, status);
                if (status[0] != 0) return;
                directory = new FileHandle(path, true);
                if (this.GetKeepAliveCountMax()) {
                    localPath = this.ResolveFullPath(path);
                    directory.SetDirectoryPath(localPath);
                    status[0] = directory.Open(0, ( directoryOpenDefault ? 0 : 1 ), null, this.protocolVersion);
                }
                else
                    directory.MarkDeleted();

                filtersChanged = false;
                ForwardRealPathRequest(this.GetConnectionId(), this.GetUserName(), path, false, status);
                if ((status[0] == 0)) {
                    if (filtersChanged) {
                        directory.SetEntries(this.GetFilters());
                        directory.MarkDeleted();
                    }
                    AddHandle(directory);
                    SetFilters(EmptyStrings);
                    handleId[0] = directory.GetName();
                }
            }
            catch (SshException error) {
                status[0] = 4;
                SetLastPath(error.G());
                q(error.c(), error.G());
            }
            catch (System.Exception ex) {
                message = ("Could not get directory listing: " + SshException.Q(ex));
                status[0] = 4;
                SetLastPath(message);
                q(-1, message);
            }
        }
        
        public void SetHandleAttributes(string handleId, string[] name, SftpFileAttributes attributes, int[] status) {
            FileHandle handle;
            string path;
            object temp_lock = zs;
            lock (temp_lock) {
                handle = FindHandle(handleId);
                if (((handle == null) 
                            || (handle.IsRegularFile() == false))) {
                    status[0] = 9;
                    return;
                }

                if ((handle.FillEntries(name, attributes, allowWrite) == true)) {
                    path = FileHelpers.CombinePath(handle.GetFullPath(), name[0], true);
                    SetFileAttributes(path, false, 0, attributes, status);
                    NormalizeAttributes(attributes);
                }
                else {
                    status[0] = 1;
                }

            }

        }
        
        public void OpenFile(string path, int access, int flags, SftpFileAttributes attributes, string[] handleId, int[] status) {
            FileHandle handle = null;
            bool existed = true;
            string localPath;
            System.Exception error;
            string message;
            LocalFileInfo file;
            try {
                path = ResolvePath(path);
                ForwardCheckFileRequest(GetConnectionId(), GetUserName(), path, access, flags, attributes, handleId, true, status);
                if ((status[0] != 0)) {
                    return;
                }

                handle = new FileHandle(path, false);
                if (this.GetKeepAliveCountMax()) {
                    localPath = ResolveFullPath(path);
                    handle.SetDirectoryPath(localPath);
                    existed = new LocalFileInfo(localPath).s();
                    status[0] = handle.Open(access, flags, attributes, protocolVersion);
                    if ((status[0] == 0)) {
                        if (ByteBufferHelper.EW(handleId[0])) handleId[0] = this.NextHandleId();
                        handle.SetName(handleId[0]);
                    }

                }
                else {
                    handle.MarkDeleted();
                }

                ForwardCheckFileRequest(GetConnectionId(), GetUserName(), path, access, flags, attributes, handleId, false, status);
                if ((status[0] == 0)) {
                    if (!ByteBufferHelper.EW(handleId[0])) {
                        RegisterHandle(handle, handleId[0]);
                    }
                    else {
                        AddHandle(handle);
                        handleId[0] = handle.GetName();
                    }

                }

            }
            catch (SshException sshError) {
                status[0] = 4;
                SetLastPath(sshError.G());
                q(sshError.c(), sshError.G());
            }
            catch (System.Exception ex) {
                error = ex;
                message = ("Could not open file: " + SshException.Q(error));
                SetLastPath(message);
                status[0] = 4;
                q(-1, message);
            }
            finally {
                if (((status[0] == 0) 
                            || (handle == null))) {
                }
                else {
                    try {
                        handle.Close();
                        file = new LocalFileInfo(handle.GetDirectoryPath());
                        if ((!existed && file.s())) {
                            file.A();
                        }
    
                    }
                    catch (System.Exception cleanupError) {
                        error = cleanupError;
                    }

                }

            }

        }
        
        public void CloseHandle(string handleId, int[] status) {
            FileHandle handle;
            SftpFileAttributes attributes;
            object temp_lock = zs;
            lock (temp_lock) {
                handle = this.FindHandle(handleId);
                if ((handle == null)) {
                    status[0] = 9;
                    return;
                }

                handle.Close();
                attributes = handle.GetInfo();
                if ((attributes != null)) {
                    this.ApplyLocalAttributes(attributes, status, handle.GetFullPath());
                }

                this.RemoveHandle(handle);
                this.ForwardRemoveDirectoryRequest(this.GetConnectionId(), this.GetUserName(), handle.GetFullPath(), handle.GetName(), status);
            }
        }

        public int ReadFileData(string handleId, long offset, int length, byte[] buffer, int[] status) {
            FileHandle handle;
            int bytesRead;
            string message;
            byte[] previousData;
            object temp_lock = zs;
            lock (temp_lock) {
                packetData = IEngineBase.a;
                handle = FindHandle(handleId);
                if (((handle == null) 
                            || (handle.IsRegularFile() == true))) {
                    status[0] = 9;
                    return 0;
                }

                bytesRead = 0;
                if ((handle.IsDeleted() == false)) {
                    if ((handle.CanRead() == false)) {
                        status[0] = 9;
                        return 0;
                    }

                    try {
                        bytesRead = handle.Read(buffer, offset);
                        if ((bytesRead == 0)) {
                            status[0] = 1;
                        }
                        else {
                            packetData = ((bytesRead == buffer.Length) 
                                        ? buffer : ByteBufferHelper.T(buffer, 0, bytesRead));
                        }

                    }
                    catch (System.IO.IOException ex) {
                        message = ("Can't read from file \"" + (handle.GetFullPath() + ("\": " + SshException.Q(ex))));
                        q(305, message);
                        status[0] = 4;
                        SetLastPath(message);
                    }

                }

                previousData = packetData;
                ForwardReadRequest(this.GetConnectionId(), this.GetUserName(), handleId, offset, length, status);
                if ((previousData != packetData)) {
                    bytesRead = packetData.Length;
                    ArrayHelper.N(packetData, 0, buffer, 0, bytesRead);
                }

                return bytesRead;
            }

        }
        
        public void WriteFileData(string handleId, byte[] data, long offset, int[] status) {
            FileHandle handle;
            string message;
            object temp_lock = zs;
            lock (temp_lock) {
                packetData = data;
                handle = FindHandle(handleId);
                if (((handle == null) 
                            || (handle.IsRegularFile() == true))) {
                    status[0] = 9;
                    return;
                }

                if ((handle.IsDeleted() == false)) {
                    if ((handle.CanWrite() == false)) {
                        status[0] = 9;
                        return;
                    }

                    ForwardWriteRequest(this.GetConnectionId(), this.GetUserName(), handleId, offset, true, status);
                    if ((status[0] != 0)) {
                        return;
                    }

                    try {
                        handle.Write(data, offset);
                    }
                    catch (System.IO.IOException ex) {
                        message = ("Can't write to file \"" + (handle.GetFullPath() + ("\": " + SshException.Q(ex))));
                        q(304, message);
                        status[0] = 4;
                        SetLastPath(message);
                    }

                }

                ForwardWriteRequest(this.GetConnectionId(), this.GetUserName(), handleId, offset, false, status);
            }
        }
        
        public void RenameEntry(string path, string newPath, int flags, int[] status) {
            path = ResolvePath(path);
            newPath = ResolvePath(newPath);
            string localPath;
            string localNewPath;
            LocalFileInfo file;
            ForwardRenameRequest(GetConnectionId(), GetUserName(), path, newPath, flags, true, status);
            if ((status[0] != 0)) {
                return;
            }

            if (this.GetKeepAliveCountMax()) {
                try {
                    localPath = ResolveFullPath(path);
                    localNewPath = ResolveFullPath(newPath);
                    file = new LocalFileInfo(localPath);
                    if ((file.y(new LocalFileInfo(localNewPath)) == false)) {
                        status[0] = 4;
                        string[] parts = new string[5];
                        parts[0] = "Cannot rename file \"";
                        parts[1] = path;
                        parts[2] = "\" to \"";
                        parts[3] = newPath;
                        parts[4] = "\".";
                        SetLastPath(string.Concat(parts));
                    }

                }
                catch (SshException error) {
                    status[0] = 2;
                    this.HandleError(error);
                }

            }

            ForwardRenameRequest(this.GetConnectionId(), this.GetUserName(), path, newPath, flags, false, status);
        }
        
        public void DeleteFile(string path, int[] status) {
            path = ResolvePath(path);
            ForwardDeleteFileRequest(GetConnectionId(), GetUserName(), path, true, status);
            if ((status[0] != 0)) {
                return;
            }

            if (this.GetKeepAliveCountMax()) {
                try {
                    string localPath = ResolveFullPath(path);
                    LocalFileInfo file = new LocalFileInfo(localPath);
                    if ((file.A() == false)) {
                        status[0] = 4;
                    }

                }
                catch (SshException error) {
                    status[0] = 4;
                    SetLastPath(error.G());
                    this.HandleError(error);
                }

            }

            ForwardDeleteFileRequest(this.GetConnectionId(), this.GetUserName(), path, false, status);
        }
        
        protected internal void ForwardOpenRequest(string connectionId, string user, string path, int control, string[] resolved, int[] status) {
            if ((fileServer != null)) {
                fileServer.t(connectionId, user, path, control, resolved, status);
            }

        }
        
        protected internal void ForwardStatRequest(string connectionId, string user, string path, int flags, SftpFileAttributes attributes, int[] status) {
            if ((fileServer != null)) {
                fileServer.B(connectionId, user, path, flags, attributes, status);
            }

        }
        
        protected internal void ForwardHandleRequest(string connectionId, string user, string path, SftpFileAttributes attributes, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.n(connectionId, user, path, attributes, before, status);
            }

        }
        
        protected internal void ForwardAttributesRequest(string connectionId, string user, string path, SftpFileAttributes attributes, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.X(connectionId, user, path, attributes, before, status);
            }

        }
        
        protected internal void ForwardListDirectoryRequest(string connectionId, string user, string path, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.P(connectionId, user, path, before, status);
            }

        }
        
        protected internal void ForwardRealPathRequest(string connectionId, string user, string path, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.W(connectionId, user, path, before, status);
            }

        }
        
        protected internal void ForwardCheckFileRequest(string connectionId, string user, string path, int access, int flags, SftpFileAttributes attributes, string[] handleId, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.P(connectionId, user, path, access, flags, attributes, handleId, before, status);
            }

        }
        
        protected internal void ForwardRemoveDirectoryRequest(string connectionId, string user, string path, string handleId, int[] status) {
            if ((fileServer != null)) {
                fileServer.b(connectionId, user, path, handleId, status);
            }

        }

        protected internal void ForwardReadRequest(string connectionId, string user, string handleId, long offset, int length, int[] status) {
            if ((fileServer != null)) {
                fileServer.l(connectionId, user, handleId, offset, length, status);
            }

        }
        
        protected internal void ForwardWriteRequest(string connectionId, string user, string handleId, long offset, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.C(connectionId, user, handleId, offset, before, status);
            }

        }
        
        protected internal void ForwardRenameRequest(string connectionId, string user, string path, string newPath, int flags, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.t(connectionId, user, path, newPath, flags, before, status);
            }

        }
        
        protected internal void ForwardDeleteFileRequest(string connectionId, string user, string path, bool before, int[] status) {
            if ((fileServer != null)) {
                fileServer.X(connectionId, user, path, before, status);
            }

        }

        static SftpSession() {
            EmptyStrings = new string[0];
        }
    }


}
