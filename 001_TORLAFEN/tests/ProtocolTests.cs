/*
 * Checks the wire layer end to end: messages serialized to bytes, framed with a length, and
 * carried over loopback TCP sockets or streams. The layers stack: `PacketSocket`/`PacketStream`
 * move framed byte arrays, and `ProtoSocket`/`ProtoStream` serialize and optionally encrypt
 * messages over them. `ProtoClient` adds a receive loop with events on top. One sample response,
 * with nested lists, enums, a UTC time, floats and raw bytes, is checked after each trip.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;
using TORLAFEN.CommLib;
using TORLAFEN.Data;
using TORLAFEN.Protocol;
using Xunit;

namespace TORLAFEN.Tests
{
    public class ProtocolTests
    {
        /// <summary>
        /// Port 0 lets the system choose a free port. The listener can stop once the single
        /// connection is accepted, because the accepted socket stays open.
        /// </summary>
        static (Socket, Socket) Pair()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var a = new Socket(SocketType.Stream, ProtocolType.Tcp);
            a.Connect(IPAddress.Loopback, ((IPEndPoint)listener.LocalEndpoint).Port);
            var b = listener.AcceptSocket();
            listener.Stop();
            return (a, b);
        }

        static ClientResponse Sample()
        {
            return new ClientResponse
            {
                InitializationResponse = new APIData
                {
                    Accounts = new List<Data.Account> { new Data.Account { ID = 7, Name = "ACC1" } },
                    States = new List<State> { new State { ID = 3, OrderID = 9, NewState = OrderState.Working, Timestamp = new DateTime(2026, 12, 1, 9, 30, 0, DateTimeKind.Utc) } },
                    LoginStatus = FailReason.WrongPassword,
                },
                Price = new PriceResponse { Ticks = new Ticks { Items = new List<Tick> { new Tick { Price = 1.5f, Volume = 3 } } }, RawData = new List<byte[]> { new byte[] { 1, 2 } } },
            };
        }

        static void AssertSample(ClientResponse r)
        {
            Assert.Equal("ACC1", r.InitializationResponse.Accounts[0].Name);
            Assert.Equal(7, r.InitializationResponse.Accounts[0].ID);
            var state = r.InitializationResponse.States[0];
            // The UTC kind must survive the trip. The next assert can't show that, because
            // `DateTime` equality compares ticks only.
            Assert.Equal((3, 9, OrderState.Working, DateTimeKind.Utc), (state.ID, state.OrderID, state.NewState, state.Timestamp.Kind));
            Assert.Equal(new DateTime(2026, 12, 1, 9, 30, 0), state.Timestamp);
            Assert.Equal(FailReason.WrongPassword, r.InitializationResponse.LoginStatus);
            Assert.Equal((1.5f, (ushort)3), (r.Price.Ticks.Items[0].Price, r.Price.Ticks.Items[0].Volume));
            Assert.Equal(new byte[] { 1, 2 }, r.Price.RawData[0]);
        }

        [Fact]
        public void MessagesRoundTripThroughBytes()
        {
            AssertSample(Serializer.Deserialize<ClientResponse>(Serializer.Serialize(Sample())));
            var framed = Serializer.SerializeLen(Sample());
            // The first 4 bytes hold the payload length in the machine's byte order as
            // `BitConverter` reads it.
            Assert.Equal(framed.Length - 4, BitConverter.ToInt32(framed, 0));
            var into = new ClientResponse { Error = new Error { Message = "kept" } };
            // Deserializing into an existing object returns that same instance. It fills in the
            // message's fields and leaves fields absent from the bytes, such as `Error`, as they
            // were.
            Assert.Same(into, Serializer.Deserialize(framed[4..], into));
            AssertSample(into);
            Assert.Equal("kept", into.Error.Message);
        }

        [Fact]
        public void PacketSocketFramesAndRejectsBadLengths()
        {
            var (a, b) = Pair();
            var writer = new PacketSocket(a);
            var reader = new PacketSocket(b);
            writer.Write(new byte[] { 5, 6, 7 });
            Assert.Equal(new byte[] { 5, 6, 7 }, reader.Read());
            var big = Sample();
            big.Price.RawData.Add(new byte[200000]);
            var done = new ManualResetEventSlim();
            ClientResponse got = null;
            var protoReader = new ProtoSocket(reader);
            // The read is started before anything is written, so the callback must wait for the
            // whole large message.
            protoReader.BeginRead(ar => { got = protoReader.EndRead<ClientResponse>(ar); done.Set(); });
            var protoWriter = new ProtoSocket(writer);
            protoWriter.EndWrite(protoWriter.BeginWrite(big, null));
            Assert.True(done.Wait(5000));
            // Index 1, because the sample already holds one raw entry.
            Assert.Equal(200000, got.Price.RawData[1].Length);
            // The test expects the reader to reject this frame with an `IOException`.
            writer.WriteLen(BitConverter.GetBytes(-1));
            Assert.Throws<IOException>(() => reader.Read());
            // Once the far side closes, a read fails with `IOException` instead of blocking.
            protoWriter.Close();
            Assert.Throws<IOException>(() => reader.Read());
        }

        [Fact]
        public void PacketStreamJoinsAMessageThatArrivesInPieces()
        {
            var (a, b) = Pair();
            var reader = new PacketStream(new NetworkStream(b));
            var framed = Serializer.SerializeLen(Sample());
            // Only 3 bytes are sent at first, less than the 4-byte length, so `Read` must wait and
            // join the pieces. The same thread then sends a second whole message.
            a.Send(framed, 0, 3, SocketFlags.None);
            var rest = new Thread(() => { Thread.Sleep(100); a.Send(framed, 3, framed.Length - 3, SocketFlags.None); a.Send(framed); });
            rest.Start();
            AssertSample(Serializer.Deserialize<ClientResponse>(reader.Read()));
            AssertSample(Serializer.Deserialize<ClientResponse>(reader.EndRead(reader.BeginRead(_ => { }))));
            // The timeout makes a read that would hang fail instead.
            b.ReceiveTimeout = 5000;
            // Three frames in one send must come back as three separate reads.
            a.Send(framed.Concat(framed).Concat(framed).ToArray());
            for (int i = 0; i < 3; i++)
                AssertSample(Serializer.Deserialize<ClientResponse>(reader.Read()));
            // A length this large is refused with `InvalidDataException`.
            a.Send(BitConverter.GetBytes(int.MaxValue));
            Assert.Throws<InvalidDataException>(() => reader.Read());
        }

        /// <summary>
        /// Holds every write until `Gate` is set, then writes or throws, so the tests control when
        /// writes finish and whether they fail.
        /// </summary>
        class GateStream : MemoryStream
        {
            public readonly ManualResetEventSlim Gate = new ManualResetEventSlim();
            public bool Fail;
            public override void Write(byte[] buffer, int offset, int count)
            {
                Gate.Wait();
                if (Fail) throw new IOException("broken");
                base.Write(buffer, offset, count);
            }
        }

        [Fact]
        public void PacketStreamWritesWaitForEachOtherAndFailTogether()
        {
            var gate = new GateStream();
            var stream = new PacketStream(gate);
            // The first write blocks in the gate, and the second, from another thread, must wait
            // behind it. After the gate opens, the frames appear whole and in start order.
            var first = stream.BeginWrite(new byte[] { 1 }, _ => { });
            var second = System.Threading.Tasks.Task.Run(() => stream.Write(new byte[] { 2, 3 }));
            Thread.Sleep(100);
            gate.Gate.Set();
            Assert.True(second.Wait(5000));
            stream.EndWrite(first);
            var reader = new PacketStream(new MemoryStream(gate.ToArray()));
            Assert.Equal(new byte[] { 1 }, reader.Read());
            Assert.Equal(new byte[] { 2, 3 }, reader.Read());
            gate.Gate.Reset();
            gate.Fail = true;
            // The first of these writes fails. The test expects the write queued behind it to
            // complete and also end in `IOException`.
            var failed = stream.BeginWrite(new byte[] { 4 }, _ => { });
            var queued = stream.BeginWrite(new byte[] { 5 }, _ => { });
            gate.Gate.Set();
            Assert.Throws<IOException>(() => stream.EndWrite(failed));
            Assert.True(queued.AsyncWaitHandle.WaitOne(5000));
            Assert.Throws<IOException>(() => stream.EndWrite(queued));
        }

        [Fact]
        public void EncryptedMessagesCrossSocketsAndStreams()
        {
            var aes = Aes.Create();
            var (a, b) = Pair();
            var left = new ProtoSocket(new PacketSocket(a));
            var right = new ProtoSocket(new PacketSocket(b));
            // Both ends use the same `Aes` object, so key and IV match. Two messages in a row
            // check that each one decodes independently.
            left.SetCryptoProvider(aes);
            right.SetCryptoProvider(aes);
            for (int i = 0; i < 2; i++)
            {
                left.Write(Sample());
                AssertSample(right.Read<ClientResponse>());
            }
            var (c, d) = Pair();
            var up = new ProtoStream(new PacketStream(new NetworkStream(c)));
            var down = new ProtoStream(new PacketStream(new NetworkStream(d)));
            up.SetCryptoProvider(aes);
            down.SetCryptoProvider(aes);
            // An asynchronous and a synchronous write are read back in the order they were
            // written.
            up.EndWrite(up.BeginWrite(Sample(), _ => { }));
            up.Write(Sample());
            AssertSample(down.Read<ClientResponse>());
            AssertSample(down.EndRead<ClientResponse>(down.BeginRead(_ => { })));
        }

        [Fact]
        public void ProtoClientDeliversMessagesAndReportsTheClose()
        {
            var (a, b) = Pair();
            var sender = new ProtoClient<ClientResponse, ClientResponse>(a);
            var receiver = new ProtoClient<ClientResponse, ClientResponse>(b);
            var got = new List<ClientResponse>();
            var closed = new ManualResetEventSlim();
            // Handlers run on the client's own thread, hence the lock around the list. The
            // keep-alive is not delivered, so the count stops at the two messages.
            receiver.OnNewMessage += (c, m) => { lock (got) got.Add(m); };
            receiver.OnDisconnected += (c, e) => closed.Set();
            receiver.StartSync();
            sender.WriteKeepAliveSync();
            sender.WriteSync(Sample());
            sender.WriteAsync(Sample());
            Assert.True(SpinWait.SpinUntil(() => { lock (got) return got.Count == 2; }, 5000));
            AssertSample(got[1]);
            // Stopping the sender closes the link, and the receiver then raises `OnDisconnected`
            // and reports `Closed`.
            sender.Stop();
            Assert.True(closed.Wait(5000));
            Assert.True(receiver.Closed);
        }
    }
}
