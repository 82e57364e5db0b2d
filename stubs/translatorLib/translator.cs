// Stand-in for the remote translator server (.NET Remoting) and its shared type. No translation
// engine is rebuilt: a text comes back marked with the target language.
// Run: mono translatorLib.exe [port]  (default 8085) serves tcp://127.0.0.1:<port>/translator
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;

namespace translatorLib
{
    public class translator : MarshalByRefObject
    {
        public enum Language { english, hindi, chinese, espanol, japanese, russian }

        public string getTranslatedString(string inputString, Language targetLanguage)
        {
            return targetLanguage == Language.english ? inputString : "[" + targetLanguage + "] " + inputString;
        }

        public static void Main(string[] args)
        {
            var props = new System.Collections.Hashtable { ["port"] = args.Length > 0 ? int.Parse(args[0]) : 8085, ["bindTo"] = "127.0.0.1" };
            ChannelServices.RegisterChannel(new TcpChannel(props, null, null), false);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(translator), "translator", WellKnownObjectMode.Singleton);
            Console.WriteLine("translator serving tcp://127.0.0.1:" + props["port"] + "/translator");
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }
    }
}
