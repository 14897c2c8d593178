/*
 * Bundles the data of one request: a RequestId that starts as None, a list of LanvaRen DataItems,
 * a string and an integer value, a stack of tuples pairing an object stack with an object, and a
 * Semaphore.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace SyroRen
{
    public class ExchangeRequest
    {
        protected RequestId m_reqId;
        public RequestId ReqId
        {
            get { return m_reqId; }
            set
            {
                m_reqId = value;

            }
        }
        public IList<LanvaRen.DataItem> SelListe { get; set; }
        public string DnValue { get; set; }
        public int IntValue { get; set; }
        public Stack<Tuple<Stack<object>, object>> SelStack { get; set; }
        public Semaphore Sem { get; set; }
        public ExchangeRequest()
        {
            m_reqId = RequestId.None;
        }
        public ExchangeRequest(RequestId id, int i, List<string> dnListe)
        {
            m_reqId = id;
        }
    } // class
} // namespace
