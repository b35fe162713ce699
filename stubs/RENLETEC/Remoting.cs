// Stand-in for the RENLETEC framework's remoting helpers (Galtarix.RENLETEC.Remoting), which are
// not here: the client formatter sink that the licence client's HTTP channel uses, handing on to
// .NET Remoting's binary formatter. Each answer is read whole and its stream closed, so that the
// HTTP connection goes back to the pool (Mono's formatter leaves it open otherwise).
using System.Collections;
using System.IO;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Messaging;

namespace Galtarix.RENLETEC.Remoting
{
    public class CaptureClientFormatterSinkProvider : IClientFormatterSinkProvider
    {
        private readonly BinaryClientFormatterSinkProvider m_oInner = new BinaryClientFormatterSinkProvider();

        public CaptureClientFormatterSinkProvider()
        {
            m_oInner.Next = new ReadWholeAnswerSinkProvider();
        }

        public IClientChannelSinkProvider Next
        {
            get { return m_oInner.Next; }
            set { m_oInner.Next = value; }
        }

        public IClientChannelSink CreateSink(IChannelSender channel, string url, object remoteChannelData)
        {
            return m_oInner.CreateSink(channel, url, remoteChannelData);
        }
    }

    class ReadWholeAnswerSinkProvider : IClientChannelSinkProvider
    {
        public IClientChannelSinkProvider Next { get; set; }

        public IClientChannelSink CreateSink(IChannelSender channel, string url, object remoteChannelData)
        {
            return new ReadWholeAnswerSink(Next.CreateSink(channel, url, remoteChannelData));
        }
    }

    class ReadWholeAnswerSink : IClientChannelSink
    {
        private readonly IClientChannelSink m_oNext;

        public ReadWholeAnswerSink(IClientChannelSink oNext) { m_oNext = oNext; }

        public IClientChannelSink NextChannelSink { get { return m_oNext; } }

        public IDictionary Properties { get { return m_oNext.Properties; } }

        public Stream GetRequestStream(IMessage msg, ITransportHeaders headers)
        {
            return m_oNext.GetRequestStream(msg, headers);
        }

        public void ProcessMessage(IMessage msg, ITransportHeaders requestHeaders, Stream requestStream,
            out ITransportHeaders responseHeaders, out Stream responseStream)
        {
            Stream oAnswer;
            m_oNext.ProcessMessage(msg, requestHeaders, requestStream, out responseHeaders, out oAnswer);
            var oCopy = new MemoryStream();
            using (oAnswer) oAnswer.CopyTo(oCopy);
            oCopy.Position = 0;
            responseStream = oCopy;
        }

        public void AsyncProcessRequest(IClientChannelSinkStack sinkStack, IMessage msg, ITransportHeaders headers, Stream stream)
        {
            m_oNext.AsyncProcessRequest(sinkStack, msg, headers, stream);
        }

        public void AsyncProcessResponse(IClientResponseChannelSinkStack sinkStack, object state, ITransportHeaders headers, Stream stream)
        {
            sinkStack.AsyncProcessResponse(headers, stream);
        }
    }
}
