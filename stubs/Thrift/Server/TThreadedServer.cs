// Stand-in for the old synchronous Apache Thrift C# runtime (the "Thrift" assembly the generated
// code of this project was written against). ApacheThrift 0.25 on NuGet is async-only, so this holds
// only the members the tree calls, written from those callers: binary protocol over TCP.

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using Thrift.Protocol;
using Thrift.Transport;

namespace Thrift.Server
{
    /// <summary>
    /// One thread per client connection; each thread answers calls with the binary protocol until the
    /// client closes the connection.
    /// </summary>
    public class TThreadedServer : TServer
    {
        private readonly object clientLock = new object();
        private readonly List<TTransport> clients = new List<TTransport>();
        private volatile bool stop;

        public TThreadedServer(TProcessor processor, TServerTransport serverTransport)
            : base(processor, serverTransport)
        {
        }

        public override void Serve()
        {
            stop = false;
            serverTransport.Listen();
            while (!stop)
            {
                TTransport client;
                try
                {
                    client = serverTransport.Accept();
                }
                catch (TTransportException)
                {
                    if (stop)
                    {
                        break;
                    }

                    throw;
                }

                lock (clientLock)
                {
                    clients.Add(client);
                }

                var thread = new Thread(() => ServeClient(client));
                thread.IsBackground = true;
                thread.Start();
            }
        }

        public override void Stop()
        {
            stop = true;
            serverTransport.Close();
            lock (clientLock)
            {
                foreach (TTransport client in clients)
                {
                    client.Close();
                }

                clients.Clear();
            }
        }

        private void ServeClient(TTransport client)
        {
            try
            {
                TProtocol protocol = new TBinaryProtocol(client);
                while (!stop && processor.Process(protocol, protocol))
                {
                }
            }
            catch (TTransportException)
            {
                // The client closed the connection (or Stop closed it).
            }
            catch (Exception ex)
            {
                Trace.WriteLine("Thrift server: error serving a client: " + ex);
            }
            finally
            {
                client.Close();
                lock (clientLock)
                {
                    clients.Remove(client);
                }
            }
        }
    }
}
