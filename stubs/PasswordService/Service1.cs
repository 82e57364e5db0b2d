// Stand-in for the outside password service that the product calls as ConPwdServiceURL
// (SOAP 1.1, namespace http://tempuri.org/ConfPasswordUtility/Service1; client:
// 002_GeneralServiceBL/src/Reference.vb). Only the operations the code calls are here.
// Each database password is kept encrypted under the two secret keys in its own file in the
// store folder (appSetting PasswordStore, relative to the site). The setup step writes them:
//   mono PasswordService.exe <store folder> <fstkey> <sndkey> <name>=<password>...
// which writes <store>/<name>.pwd. DecryptPasswordOnly reads ins.pwd; DecryptPasswordForRI
// reads the file its path names (relative to the store). Wrong keys give no password ("").
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Services;

namespace ConfPasswordUtility
{
    [WebService(Namespace = "http://tempuri.org/ConfPasswordUtility/Service1")]
    public class Service1 : WebService
    {
        [WebMethod]
        public string DecryptPasswordOnly(string fstkey, string sndkey)
        {
            return PasswordStore.Read(StorePath("ins.pwd"), fstkey, sndkey);
        }

        [WebMethod]
        public string DecryptPasswordForRI(string fstkey, string sndkey, string path)
        {
            return PasswordStore.Read(StorePath(path), fstkey, sndkey);
        }

        static string StorePath(string file)
        {
            string store = Path.Combine(HttpRuntime.AppDomainAppPath, ConfigurationManager.AppSettings["PasswordStore"]);
            return Path.GetFullPath(Path.Combine(store, file));
        }
    }

    public static class PasswordStore
    {
        // File: base64(salt 16 | iv 16 | AES-256-CBC ciphertext | HMAC-SHA256 32); AES and HMAC keys
        // come from PBKDF2 over both secret keys.
        static void Keys(string fstkey, string sndkey, byte[] salt, out byte[] enc, out byte[] mac)
        {
            using (var kdf = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(fstkey + "\n" + sndkey), salt, 10000))
            {
                enc = kdf.GetBytes(32);
                mac = kdf.GetBytes(32);
            }
        }

        public static void Write(string file, string fstkey, string sndkey, string password)
        {
            byte[] salt = new byte[16], enc, mac;
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(salt);
            Keys(fstkey, sndkey, salt, out enc, out mac);
            using (var aes = Aes.Create())
            {
                aes.Key = enc;
                aes.GenerateIV();
                byte[] plain = Encoding.UTF8.GetBytes(password);
                byte[] body = salt.Concat(aes.IV).Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray();
                using (var h = new HMACSHA256(mac))
                    File.WriteAllText(file, Convert.ToBase64String(body.Concat(h.ComputeHash(body)).ToArray()));
            }
        }

        public static string Read(string file, string fstkey, string sndkey)
        {
            byte[] all = Convert.FromBase64String(File.ReadAllText(file).Trim());
            byte[] body = all.Take(all.Length - 32).ToArray(), enc, mac;
            Keys(fstkey ?? "", sndkey ?? "", body.Take(16).ToArray(), out enc, out mac);
            using (var h = new HMACSHA256(mac))
                if (!h.ComputeHash(body).SequenceEqual(all.Skip(body.Length)))
                    return "";
            using (var aes = Aes.Create())
            {
                aes.Key = enc;
                aes.IV = body.Skip(16).Take(16).ToArray();
                byte[] plain = aes.CreateDecryptor().TransformFinalBlock(body, 32, body.Length - 32);
                return Encoding.UTF8.GetString(plain);
            }
        }

        // Setup step: write <store>/<name>.pwd for each <name>=<password>.
        public static int Main(string[] args)
        {
            if (args.Length < 4)
            {
                Console.Error.WriteLine("usage: mono PasswordService.exe <store folder> <fstkey> <sndkey> <name>=<password>...");
                return 2;
            }
            Directory.CreateDirectory(args[0]);
            foreach (string pair in args.Skip(3))
            {
                int eq = pair.IndexOf('=');
                Write(Path.Combine(args[0], pair.Substring(0, eq) + ".pwd"), args[1], args[2], pair.Substring(eq + 1));
            }
            return 0;
        }
    }
}
