/*
 * Handler contract: init from its config element, process each request string, then term.
 */
namespace mitetia.webSocket.wsXml.dispatcher {
    public interface IHandler {
        void init(global::mitetia.webSocket.wsXml.dispatcher.CHandler vCHandler, global::System.Xml.XmlElement vXmlElement);
        string process(string str);
        void term();
    }
}
