/*
 * Locates, reads and checks this provider's license, and reports its state as result codes,
 * exceptions or display text. The static constructor decrypts a table of caller-authorization
 * entries. It then gathers a node id and a license serial and stores them in one shared
 * ConnectionState2. License checks flow from the internal entry points into BuildLicenseMessage,
 * then ReadVersionedLicense, then ReadRegistryLicense. That last method reads the license from a
 * .lic file in the home or assembly directory, or else from the HKEY_LOCAL_MACHINE registry, and
 * passes the bytes to MachineIdProvider helpers. Any nonzero result code becomes a
 * LicenseException. VerifyCallerAuthorization separately lets listed caller types through when a
 * supplied key's SHA-512 hash is found in the table.
 */
using System;
using System.Collections;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Security.Cryptography;

namespace SqlNormalization
{
	/// <summary>
	/// All state here is static, so every caller in the process shares it. The MachineIdProvider
	/// helpers are always reached through static calls, not through an instance.
	/// </summary>
	sealed class LicenseValidator : MachineIdProvider
	{
		/// <summary>
		/// Holds the first license key text that LoadLicenseStatus learns. It starts as the empty
		/// string and is written only while still empty, so the first key found stays.
		/// GetCachedLicense returns it directly only when it is non-empty and no output arrays are
		/// passed.
		/// </summary>
		static string cachedLicense;
		
		/// <summary>
		/// Key material for DecryptEntry, turned into a string by StringHelper.pc before each use.
		/// </summary>
		static readonly byte[] entryKey = {79,69,77,95,75,69,89,95,48};
		
		/// <summary>
		/// Read in pairs: each even index is a lookup key and the next odd index is the encrypted
		/// value, which decrypts to a comma-separated list of type names. The array must have an
		/// even length, or the static constructor reads past the end at index + 1.
		/// </summary>
		static readonly String[] encodedEntries = {"7MkJ3dctlQkyxSyhmXPg/APmkqbq5Xiw913lF6MSkADBbbgQkTyhxArZbTf7mC2bNyRLs9FNwQNJdtGZATIDPA==","SRgBa7509JcS8Tv8omQVeyf0eo8o8GQT4T3+SoOOEQ+8L5Iy8581ZVLTZX8PT14ysj+uWbV3G0WydU3B6wvNYg==","Bq5Rn4BHLArF3OxYkZVdnIFGk13G52wRpcJifbdkY2DmyD42AA4JUb0UAEGWMHIl1MtB6uqPF3dP4ITOtAvP0A==","SRgBa7509JcS8Tv8omQVeyf0eo8o8GQT4T3+SoOOEQ+8L5Iy8581ZVLTZX8PT14ysj+uWbV3G0WydU3B6wvNYg==","74sKPpYseuuBq2JRDAGornPuXvQ1hSuU/4yC/Bblgzex8Jq9dALE1MfzcXTh/ROXzu9xtQU8ahKQpz4H3ZgzRw==","G5LXlCKbvIzbb+MQxaJf834LT6hcNdvcO2do4EB4TILXpdDGQebCHTLd7+4LKVS/","TYQLoHiAY5+JFeQLzoUNc7s7CcZzDu/z2rgkWQZK1NoOWqYhMwqZTOtyUjb7HZfsjBL2uGoj6EffKGGMutkNOg==","N0Z6drrwn543hjNIOciRSNNnOnpUcAhFp/gnJErfJPA=","cqmaB5n9XLOUEnwjmwglF5GabwyYDilkXkdskSlRBoiRyioENCvjWOjFOp9igMVWfBtea8pOsQ9Qm9IXudVwwQ==","2XENBufEaKnHqW4a/oFR5gL0jfiqSHo4dYUt/gvZLX8=","XtHxi3e4EEw50vAc9YcQLHsUXJmSZrsQMa26jq723QTKt8mW7oJt0oigqWJBkJz85iEwMvnhTJYwIE6joMQ/iw==","OUAJEhmMFXeBAgaj9jHjUizxCUIS5D3Ac4gZtP/NuNUg/oiaW8MFzn9wlStCLAyvorSjWznqdzVxPy2PARJJnms0qmnTPWrpCmE6f2pcEaKLzld6qNgHihKChZ6p5O1QeHGY027qIzgysqeWGiYo1u6Jcdef/sgEDzKazaVsUm8=","p2aAwBVeVyiWnztkp3enbBDRC6WFCdM74IqR3p6Kh9eMp0vqcvjHdQE9XQgvbzPX3Ue3lG4onYXWwlI976COtQ==","6fX7n8aPFzOyxTx/orpIJDtnE2Q6bFTqtHjRgDiL/550ZtaTT55/Fk1k3FBnKMRjZ6lsH9ainCPpIGWN7d4egA==","vDsBNxaQ6GmZo8UuQQF8+iF36tZ69eWFRHJZV5rVUd3h+N/nWje8YH+K7nqAr57rZAsos6qWA/mdSgnW9gV5DA==","3KXPNr9xYG29/gaHbELoUa3x+PgPQ6a8a10M5HxeqAsn9HqPKPBkE+E9/kqDjhEPsj+uWbV3G0WydU3B6wvNYg==","ZMDk+yoVf+4OpWJ6RRXKJlyKltP2a72CIGjpBTBHXFBNB/ZcfSrc+FRfQ7sEY2pxUkVLDWl/fd/aN4FpOeJkMQ==","CtxLWynT6vBKKzEL9vuFH9hmWZLnx+0LcndBTk0vrcZ0DrVAvT/JTKIgusO2h8Koi2IJIMCtIz72hZ3QE5JFuQ==","UsGmKexyxvpuKadhUsDvUX+UOW0+GOukpN3tl0pN5NP+jHMY2shuaxi/kxZrP6xvDrz2FSCRq3rBAMcf9QfL6Q==","13xLNIy2ErVCv36lfOVTRw3DT3V1nGE9UpP5vlcmz8ZeT+eG/mVu811wOeFvANxE4eAZjQMkujKnio2TW3H7Yy3TdnQybNl2IgqFcYxyJp0=","UADirJUg/yhZ6G1VktMrpu4sxHnuoRIh2FAolr2RVpaxMkS0F2W1kQU7/PtOz6chadhwGwM0Z/XMUtustvtchQ==","M4L/sWUPMGSaQHKQHzM1AbI/rlm1dxtFsnVNwesLzWI=","sIHGhoscrXPwGBbRqOkmlMhflA5E7GugXhynlYnVLSjj96Cs+3vyc/8WNbB7EJAsD/GQfiWS7NyHAuI1DRgg0g==","W5vmciHLwU8QXFOzOobocjOQBPr37DSSJWxrGahWHRhtbuCyPw083LcLtQqYLAHy95wlCYpvkfTqlZPxlxvL2zFjeF65+HP0nrDMDOttAedOZEMqp0a+l4gduK680wQj","zcTLecUd+uoPLFFlDoPh4Hp9H08UUWBXPXP1nyM8KTIEpVMps2an02cd0AcDrCMsDWWJi63QcIagyNnH+rKi2A==","1VbjLFO6XPR0KYs9i/8lRKwKmzEnkNgxrNiLBlKH6HZtfGG5USG+hIm6A5F26W0wU/JdMaAbqbYoVT6AGyN9tg==","3yxS7fcjDun2jklV09wrXQC+cZK/NP/VzzY6SLnni/D11kb0VHTwMpQb2Hv6IaLgyJMtON7N46KkizrsbA0kmw==","zBLXGIDbBLcQ5X0fXg5BU7I/rlm1dxtFsnVNwesLzWI=","+LE+0BC76xoBTn9P7+GGCDhvNf0clP0XGDAztw4DNtTjtMdaAwdQvFpAcGJIQPMfD8vlAfCWwTlHSlmCPPxlrQ==","Ns7QU4QxpSgiJT/IiC6pQLZL7QkFaXkP+w4vUMaHkSE=","VoaDtRooqd5Bo/oz12jfKNN21v5m336vfqyN/GpOEvYvUz7sjJfMXLr0sqtDsE+DpLMPH3XLHjtQaaNdXS3Kwg==","FMO/13rXWNiMCi9UZftvZqTjYs2EAFBC3NXtbhdYyyHYUO/+MqajtTs5EDJiDvQ9PLvpDqb/La7FyzReYYKyiQ==","GaRP+1oXUfuJHrKKban7FKGeFz0Ff7pDJtAu1XetNDSLM84rv+LaFdoM3vyukdHbjfR8+7n5+7rDupqDOwkeng==","eugy8bush2IOn33Z+aPY/A==","ZMwbc/MiL/v/htp+To7CvF7v4y6wZWA73/UhOrENVp0hB0TSfx0j7Vh3B1SnrCIf+e/a0JiZtexEudMjsfs/rw==","xllxIRITIfMDO29K6wVuEcEvhaLjshfsUyYlNNFFt5uw86ZWsA1ysEREkQP92JQlsj+uWbV3G0WydU3B6wvNYg==","irVXjN+CMuvJ9OjK5h2R8+6yDhjlPxWhIOt5cip2du4o+YIQqggrgzcX9peXmOoZaGdOBzV+8NqCzeEtvEsXUQ==","P+EfZTqhGLJ3LVNd6LsNN0lkNKhtPJfaUlY6JcGf3Oo=","0XYnHQlC30GfW0WFsT6h5ZJ3A6TqgjMlPHXaUiCnRmqeAjolaZW0dPVM3olL4TaJm4fS9mj9yD4aEYfKyI4q/Q==","QevX3fMhqdxbwqF8Ss5KSQ==","UlqBq0Iwz5qSkRq1WJ61+vCYqO48IW4VVauW9XmRzzSM4tSuq++4oy8L0Oz8kXzWsd2F5U54Aw2AQ952Ur9ceA==","gvAC4wXogwwqbxe1ki594XSDlr0nsd4NR8jvVBXBXWmG6j+NlsyC2Mfkn8BUcFbmJKkq5Xgq1BUqCf6ZoG9N1QezfN7JIjNWrW5KoiB5pik=","warSXASCj7GGZ8RvoDJoTiorvRdKwo2QppDvbY1mYpBvg3AhnmYgPQmDHlfeD2Y1UCsqbP6Q9ydAfUCPQqIFzw==","aJmhXthAmsMLBVZVW+EBJzvkiSURUiLJ0ADSJYYrbSdXdJb0evlANt94dewF4BMJ","3OH9r/fUclSBgvGFO91jO7ZGousr2W6OsALL9jk7W7W/kgVVacgADaRdSiuN8uBNzYYz0lcQHw3gDz7uGnefuw==","QtGtwNT38iaamMRaMD2jLsGKRe1yiEKDD4LuMylusoJ8vGku9/B+yTwxHcQrwJR1NCQQp7f1P3L1L61j70AT1Q==","lBw2GdFXNLeSzVwNQ571m4jrMFhcFtUkyqREwO9k9IF1MS76Oha1BekH1wltyhtjAg6uMcFhfFDwwIIYNhZYww==","CbA+3sTWQzsm/569vFmS9XkvoCZGago8+Koh0NvnCUUHTs2EyMqR/7Vu07EHxqwEcdZ1gXVww6GjXfzL2nmD8tbz+KDzwZRjPTX9nbJDKIE=","CavW5XtTFPpyW9rkUQBq48jBLXf1IoKN7T2d+He91YwJ/Ew49ua0Da6Uvd6L/bOdRn4JmsbTjqcGYQL0XhIDlg==","dMo5Zv6MQkjeoGM8iiFxYxj/F61QumbhaHGUdknUldL1BSVUoFuBSZiT/MoYQxFZh+XpyiP78gkJLfipDyH3VQ==","CBdW9ZjGomBLQPZvIaKq2ZTfE3BLlLAKsYD6nbMRmea2ut2V8E8eH/Ty3oDu9XnYo4b8HOr4uOJcmM9FEIcsog==","AIQDY12MUj5IHJr+L+zZ9ZeS3uAlV2kzUkKz5bKxsWU=","9+Dnk22NXc5AbkzNpHYGkjdZtaXY99y6i+1nQHFI03uJ0shGLzVRQTxXRcaJPy+7krjSLLBMXTZ6dAC3iZwX1A==","iBx7Pd05UhnWPfOlKeRQwTiV9xdCbpE4A/I+NmIjLL/Yn5InppzRzmJTasyWL+1KHpTDTjsDxVngnidkzPrdgQ==","etp/GCNVf1O2luihxCknmyHLM1T20bG8px357wlG4zkaV8gDaxlCXTUVNgC+LgNxTh6K5Z3Ih9lRxRT6QLKJ7g==","sAZ5BtcXKToVX0eEWhUcLcDtqtOm85VA3fTvH09Td3YL1rl3mis1Aye/TIJAFH7F"};
		/// <summary>
		/// Maps each lookup key to its decrypted type-name list. It is filled once in the static
		/// constructor and only read afterwards.
		/// </summary>
		static Hashtable entryTable = new Hashtable();
		
		/// <summary>
		/// Runs once before first use of the class. Any exception that escapes it, such as a
		/// duplicate key passed to Hashtable.Add, leaves the type unusable for the rest of the
		/// process.
		/// </summary>
		static LicenseValidator() {
			cachedLicense = "";
			
			int index = 0;
			// Steps two at a time so each pass consumes one key and its encrypted value.
			while (index < encodedEntries.Length) {
				// DecryptEntry turns any decryption failure into "". A bad entry is therefore
				// stored with an empty value instead of aborting type initialization.
				entryTable.Add(encodedEntries[index], DecryptEntry(encodedEntries[index + 1]));
				index = index + 2;
			}
			string nodeId;
			try {
				// A failure to read the machine id is not fatal; the fixed fallback text is stored
				// in its place.
				nodeId = MachineIdProvider.O();
			}
			catch (Exception) {
				nodeId = "UnknownNodeId";
			}
			
			// Single-element arrays serve as out-slots for GetCachedLicense. The reassignment of
			// flags leaves betaFlag and trialFlag as two separate arrays.
			bool[] flags = new bool[1];
			bool[] betaFlag = flags;
			flags = new bool[1];
			bool[] trialFlag = flags;
			// Starts at -1 so that a code never written by the license read stays distinguishable
			// from a real result.
			int[] codeHolder = {
				-1
			};
			int[] codes = codeHolder;
			String ser;
			try {
				// Passing non-null arrays bypasses the cache fast path and forces a full license
				// read. BuildLicenseMessage writes the read result into codes[0] before it throws
				// on failure, so codes[0] holds the failure code even when this call lands in the
				// catch block.
				ser = GetCachedLicense(betaFlag, trialFlag, codes);
			}
			catch (Exception) {
				ser = "UnknownSerialNumber";
			}
			
			// The snapshot combines the node id, serial, beta flag and result code with two fixed
			// strings.
			licenseState = new ConnectionState2(nodeId, ser, betaFlag[0], codes[0], "LGRMA", "9539");
			// IsSerialAccepted returns false for any serial as written, so y(false) is applied on
			// every initialization.
			if (!IsSerialAccepted(ser)) {
				licenseState.y(false);
			}
		}
		
		
		/// <summary>
		/// Set once by the static constructor; GetLicenseInfo hands out this same instance to every
		/// caller.
		/// </summary>
		static ConnectionState2 licenseState;
		
		/// <summary>
		/// Writes 16 fixed bytes from index 0, so buffer needs at least 16 elements. When transform
		/// is nonzero, MachineIdProvider.W then rewrites the buffer with 82 and 65 as arguments.
		/// The primary and secondary keys differ only in their final byte.
		/// </summary>
		private static void FillPrimaryKey (byte[] buffer, int transform) {
			int i = 0;
			
			buffer[i++] = 75;
			buffer[i++] = 69;
			buffer[i++] = 89;
			buffer[i++] = 95;
			buffer[i++] = 80;
			buffer[i++] = 76;
			buffer[i++] = 65;
			buffer[i++] = 67;
			buffer[i++] = 69;
			buffer[i++] = 72;
			buffer[i++] = 79;
			buffer[i++] = 76;
			buffer[i++] = 68;
			buffer[i++] = 69;
			buffer[i++] = 82;
			buffer[i++] = 49;
			
			if (transform != 0) {
				MachineIdProvider.W(buffer, 82, 65);
			}
		}

		
		/// <summary>
		/// Every caller of this overload gets the transformed key.
		/// </summary>
		private static void FillPrimaryKey (byte[] buffer) {
			FillPrimaryKey(buffer, 1);
		}

		
		/// <summary>
		/// Same layout as FillPrimaryKey except for the last byte. ValidateLicenseBytes passes a
		/// 17-byte buffer, whose final element stays zero.
		/// </summary>
		private static void FillSecondaryKey (byte[] buffer, int transform) {
			int i = 0;
			
			buffer[i++] = 75;
			buffer[i++] = 69;
			buffer[i++] = 89;
			buffer[i++] = 95;
			buffer[i++] = 80;
			buffer[i++] = 76;
			buffer[i++] = 65;
			buffer[i++] = 67;
			buffer[i++] = 69;
			buffer[i++] = 72;
			buffer[i++] = 79;
			buffer[i++] = 76;
			buffer[i++] = 68;
			buffer[i++] = 69;
			buffer[i++] = 82;
			buffer[i++] = 50;
			
			if (transform != 0) {
				MachineIdProvider.W(buffer, 82, 65);
			}
			
		}

		
		/// <summary>
		/// Always applies the transform, like the primary overload.
		/// </summary>
		private static void FillSecondaryKey (byte[] buffer) {
			FillSecondaryKey(buffer, 1);
		}

		internal static ConnectionState2 GetLicenseInfo() {
			return licenseState;
		}
		
		/// <summary>
		/// Builds the decryption key string from entryKey, decrypts entry with PasswordCrypto.A,
		/// and converts the result back with StringHelper.pc. Any exception yields "", so callers
		/// cannot tell a failure from an empty plaintext.
		/// </summary>
		internal static String DecryptEntry (String entry) {
			try {
				return (StringHelper.pc(PasswordCrypto.A(StringHelper.pc(entryKey),entry)));
			}
			catch {
				return ("");
			}
		}
		
		/// <summary>
		/// Returns true only when some comma-separated key hashes to a table entry, carries a
		/// version suffix starting with "v1.", and a type named in that entry appears anywhere on
		/// the current call stack.
		/// </summary>
		internal static Boolean VerifyCallerAuthorization(String callerKeys) {
			String[] keys = StringHelper.u(callerKeys, true, ",", true);
			
			if (keys != null) {
				foreach (String key in keys) {
					String hash = "";
					try {
						// The key is hashed with SHA-512 and hex-encoded before lookup. If hashing
						// throws, hash stays "" and is still looked up.
						hash = StringHelper.ToHexString(SHA512.Create().ComputeHash(StringHelper.pe(key)));
					}
					catch {
					}
					
					if (entryTable.ContainsKey(hash)) {
						// The version suffix is the text after the last underscore, lower-cased; a
						// key without an underscore counts as "v1.". For example, "name_V1.4"
						// gives "v1.4" and passes, while "name_v2" fails.
						String keyVersion = "v1.";
						int separator = key.LastIndexOf("_");
						if (separator > -1) {
							keyVersion = key.Substring((separator + 1)).ToLower();
						}
						
						String[] typeNames = StringHelper.u((String)entryTable[hash], true, ",", true);
						if (typeNames != null && (typeNames.Length > 0) && keyVersion.StartsWith("v1.")) {
							// A trailing '*' marks a prefix pattern and is stripped, so
							// "Sample.Tools.*" matches any type whose full name starts with
							// "Sample.Tools.". An empty name would index at -1 here and throw out
							// of this method.
							Boolean[] isPrefix = new Boolean[typeNames.Length];
							for (int i = 0; i < typeNames.Length; i ++) {
								isPrefix[i] = (typeNames[i][(typeNames[i].Length - 1)] == '*');
								if (isPrefix[i]) {
									typeNames[i] = typeNames[i].Substring(0,(typeNames[i].Length - 1));
								}
							}
							
							// Captures the stack without file information. The frames include this
							// method and every caller above it, and the first frame whose type
							// matches any pattern returns true.
							StackFrame[] frames = new StackTrace(false).GetFrames();
							foreach (StackFrame frame in frames) {
								for (int r = 0; r < typeNames.Length; r++) {
									// ReflectedType can be null for methods not declared on a
									// type; such frames are skipped.
									Type callerType = frame.GetMethod().ReflectedType;
									if (callerType == null) {
										continue;
									}
									
									if (isPrefix[r]) {
										if (callerType.FullName.StartsWith(typeNames[r])) {
											return (true);
										}
									}
									else {
										if (callerType.FullName.Equals(typeNames[r])) {
											return (true);
										}
									}
								}
							}
						}
					}
				}
			}
			
			// Reached when the key list is null, no hash matches, the version suffix is wrong, or
			// no frame type matches.
			return (false);
		}
		
		internal static void ReadLicenseStatus (Int32 version, Type caller, String code, Boolean shortMessage, ref Int32 daysLeft) {
			// A non-null code gets a NUL terminator and is converted to bytes by
			// MachineIdProvider.L. A null code stays null, so LoadLicenseStatus falls back to the
			// installed license.
			LoadLicenseStatus(version, caller, (code != null ? MachineIdProvider.L((code + "\u0000")) : null), shortMessage, ref daysLeft);
		}

		internal static Int32 ValidateLicenseCode (Int32 version, String code) {
			// Uses the same NUL-terminated conversion as ReadLicenseStatus and returns the raw
			// status code, where 0 means the code passed both checks.
			Int32 result = ValidateLicenseBytes(version, (code != null ? MachineIdProvider.L((code + "\u0000")) : null));
			return (result);
		}
		
		/// <summary>
		/// A null code yields 18. Otherwise the code is checked with the secondary key and version,
		/// and only if that returns 0 does the 'M' check run. The first nonzero result is returned.
		/// </summary>
		internal static Int32 ValidateLicenseBytes(Int32 version, Byte[] code) {
			if (code == null) {
				return (18);
			}
			else {
				Byte[] key = new Byte [17];
				FillSecondaryKey(key);
				Int32 result = MachineIdProvider.u(code, key, version);
				if (result == 0) {
					result = MachineIdProvider.c(code, 'M');
				}
				return (result);
			}
		}
		
		/// <summary>
		/// Returns quietly when the supplied code validates. Otherwise it checks the installed
		/// license, which throws a LicenseException if none is valid, so this method either returns
		/// normally or throws. The installed key is cached only if nothing was cached before.
		/// </summary>
		internal static void LoadLicenseStatus (Int32 version, Type caller, Byte[] code, Boolean shortMessage, ref Int32 daysLeft) {
			Int32 status = 18;
			if (code != null) {
				status = ValidateLicenseBytes(version, code);
			}
			
			if (status == 0) {
				return ;
			}
			
			String licenseKey = null;
			GetLicenseDetailInternal(version, caller, ref status, ref licenseKey, true, shortMessage, ref daysLeft);
			
			if ("".Equals(cachedLicense)) {
				cachedLicense = licenseKey;
			}
		}
		
		
		/// <summary>
		/// The fast path returns the cached key only when it is non-empty and all three arrays are
		/// null. Otherwise missing arrays are allocated so their first elements can be passed by
		/// ref, and the installed license is read for version 14. The message string from
		/// BuildLicenseMessage is discarded; the raw key read from storage is returned. Exceptions
		/// propagate, and cachedLicense is not updated here.
		/// </summary>
		internal static String GetCachedLicense (Boolean[] betaFlag, Boolean[] trialFlag, Int32[] codes) {
			String license = cachedLicense;
			if (!((license != null) && (license.Length != 0) && (betaFlag == null) && (trialFlag == null) && (codes == null))) {
				String licenseKey = null;
				Int32 daysLeft = -1;
				if (betaFlag == null) {
					betaFlag = new Boolean [1];
				}
				
				if (trialFlag == null) {
					trialFlag = new Boolean [1];
				}
				
				if (codes == null) {
					codes = new Int32 [1];
				}
				
				BuildLicenseMessage(14, null, ref codes[0], ref licenseKey, true, false, ref daysLeft, ref trialFlag[0], ref betaFlag[0]);
				
				license = licenseKey;
			}
			
			return (license);
		}

		/// <summary>
		/// Looks first in a fixed subfolder of the user's home directory, then beside the executing
		/// assembly. Returns null when neither holds the fixed license file name.
		/// </summary>
		private static String FindLicenseFile () {
			String licenseFile = null;
			
			// licenseFile is always null at this point, so the home-directory check always runs.
			if (licenseFile == null) {
				// HOME is used when set; otherwise the Windows home drive and path are combined
				// through environment expansion.
				string homeDir = Environment.GetEnvironmentVariable("HOME");
				if (string.IsNullOrEmpty(homeDir)) {
					homeDir = Environment.ExpandEnvironmentVariables("%HOMEDRIVE%%HOMEPATH%");
				}
				
				string licenseDir = Path.Combine(homeDir, ".cdata");
				if (File.Exists(Path.Combine(licenseDir, "System.Data.CData.PowerBIXMLA.lic"))) {
					licenseFile = Path.Combine(licenseDir, "System.Data.CData.PowerBIXMLA.lic");
				}
				else {
					licenseFile = null;
				}
				
			}
			
			if (licenseFile == null) {
				/* local path */
				string codeBase = Assembly.GetExecutingAssembly().CodeBase;
				string assemblyPath = Uri.UnescapeDataString(new Uri(codeBase).LocalPath);
				
				string assemblyDir = Path.GetDirectoryName(assemblyPath);
				if (File.Exists(Path.Combine(assemblyDir, "System.Data.CData.PowerBIXMLA.lic"))) {
					licenseFile = Path.Combine(assemblyDir, "System.Data.CData.PowerBIXMLA.lic");
				}
				else {
					licenseFile = null;
				}
				
			}
			
			String result = licenseFile;
			return (result);
		}

		/// <summary>
		/// Reads a license key and its activation value from either the license file or the
		/// registry, then verifies them with cipherKey. It returns 6 when the key or default value
		/// is missing, 7 or 10 for byte checks that fail, 8 for a missing or failing activation,
		/// and otherwise the result of MachineIdProvider.S.
		/// </summary>
		private static Int32 ReadRegistryLicense (String keyPath, Byte[] cipherKey, ref String licenseKey, ref Byte[] licenseBytes) {
			Byte[] activation = null;
			
			Hashtable entries = null;
			// nodeId starts as 42 followed by 0; 42 is the character code of '*', which later
			// checks treat as the wildcard node.
			Byte[] nodeId = new Byte [20];
			nodeId[0] = 42;
			nodeId[1] = 0;
			
			Int32 result = 0;
			TextReader reader = null;
			
			String licenseFile = FindLicenseFile();
			if (licenseFile != null) {
				reader = File.OpenText(licenseFile);
			}
			
			if (reader != null) {
				entries = new Hashtable();
				
				try {
					// The file uses registry-export layout: a bracketed section header naming the
					// full HKEY_LOCAL_MACHINE path, then name=value lines up to a blank line.
					keyPath = "[HKEY_LOCAL_MACHINE\\" + keyPath + "]";
					String line;
					while ((line = reader.ReadLine()) != null) {
						if (line.Equals(keyPath)) {
							break;
						}
					}
					
					// A null line means end of file came before the section header.
					if (line == null) {
						return (6);
					}
					
					char[] quotes = {
						'"'
					};
					while ((line = reader.ReadLine()) != null) {
						if (line.Length == 0) {
							break;
						}
						
						// Each line must contain '='; otherwise Substring gets -1 and throws, and
						// the finally block still closes the reader. A duplicate name makes
						// Hashtable.Add throw. Surrounding double quotes are trimmed from names
						// and values.
						int separator = line.IndexOf("=");
						string name = line.Substring(0,separator);
						string value = line.Substring((separator + 1));
						entries.Add(name.Trim(quotes),value.Trim(quotes));
					}
					
				} finally {
					reader.Close();
				}
				
				// "@" is the export-file name for a key's default value, which holds the license
				// key.
				if (!entries.ContainsKey("@")) {
					return (6);
				}
				
				licenseKey = (String)entries["@"];
				licenseBytes = wvb.P((licenseKey + "\u0000"));
			}
			else {
				try {
					// Registry mode reads the default (unnamed) value of the subkey. A
					// SecurityException becomes a driver error tagged LicenseException, and any
					// other failure maps to 6.
					Microsoft.Win32.RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath);
					if (registryKey == null) {
						return (6);
					}
					
					Object value = registryKey.GetValue(string.Empty);
					if (value == null) {
						return (6);
					}
					
					licenseKey = (String)value;
					licenseBytes = wvb.P(((String)value + "\u0000"));
				}
				catch (System.Security.SecurityException ex) {
					throw DriverErrors.CreateFromRecord(ExceptionMessageBuilder.W(@"Error reading registry: {0}", ex.Message).WithProperty("exception.code", "LicenseException").Build());
				}
				catch (Exception) {
					return (6);
				}
				
			}
			
			// After MachineIdProvider.P processes the bytes, a zero first byte returns 7 and a
			// byte 5 rejected by d returns 10.
			MachineIdProvider.P(licenseBytes,0);
			if (licenseBytes[0] == 0) {
				return (7);
			}
			
			if (!MachineIdProvider.d(licenseBytes[5])) {
				return (10);
			}
			
			// Byte 5 decides whether activation is tied to this machine. When t accepts it, the
			// wildcard node id is kept; otherwise the machine id is converted to bytes.
			if (MachineIdProvider.t(licenseBytes[5])) {
				nodeId[0] = 42;
				nodeId[1] = 0;
			}
			else {
				nodeId = wvb.P(MachineIdProvider.O());
			}
			
			try {
				// The activation value's name comes from the first 8 node-id bytes, and any name
				// starting with '*' is collapsed to "*". keyPath was rewritten to the bracketed
				// form only in file mode, where entries is non-null, so the registry branch still
				// opens the plain subkey path.
				String nodeName = MachineIdProvider.H(nodeId,0,8);
				if (nodeName[0] == '*') {
					nodeName = "*";
				}
				
				Object activationValue = null;
				if (entries != null) {
					activationValue = entries[nodeName];
				}
				else {
					activationValue = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath).GetValue(nodeName);
				}
				
				if (activationValue == null) {
					return (8);
				}
				
				activation = wvb.P(((String)activationValue + "\u0000"));
			}
			catch (Exception) {
				return (8);
			}
			
			
			// For the wildcard node, null is passed in place of a node id.
			if (nodeId[0] == 42) {
				result = MachineIdProvider.e(licenseBytes,null,activation,cipherKey);
			}
			else {
				result = MachineIdProvider.e(licenseBytes,nodeId,activation,cipherKey);
			}
			
			// The 'M' check runs only after the activation check passes. Any nonzero result from
			// either check is reported as 8.
			if (result == 0) {
				result = MachineIdProvider.n(licenseBytes,'M');
			}
			
			if (result != 0) {
				return (8);
			}
			
			return (MachineIdProvider.S(licenseBytes));
		}

		private static Int32 ReadVersionedLicense (String keyPath, Byte[] cipherKey, Int32 version, ref String licenseKey, ref Byte[] licenseBytes) {
			Int32 result = ReadRegistryLicense(keyPath, cipherKey, ref licenseKey, ref licenseBytes);
			if (result != 0) {
				return (result);
			}
			
			if (licenseBytes == null) {
				return (result);
			}
			
			if (!MachineIdProvider.I(licenseBytes[5])) {
				return (result);
			}
			
			if (version == (10 * (licenseBytes[6] - 48) + licenseBytes[7] - 48)) {
				return (0);
			}
			
			// On a version mismatch the lookup retries under a subkey named after the version, for
			// example keyPath\14. In file mode this means a section header ending in \14.
			Int32 previous = result;
			keyPath = (keyPath + @"\" + version);
			result = ReadRegistryLicense(keyPath, cipherKey, ref licenseKey, ref licenseBytes);
			if (result != 0) {
				// previous is always 0 here, so a result of 5 from the versioned subkey falls back
				// to accepting the base license. Any other failure is returned as is.
				if (result == 5) {
					return (previous);
				}
				else {
					return (result);
				}
			}
			
			// The versioned entry must itself be version-bound (10 if not) and must carry exactly
			// the requested version (11 if not).
			if (!MachineIdProvider.I(licenseBytes[5])) {
				return (10);
			}
			
			if (version != (10 * (licenseBytes[6] - 48) + licenseBytes[7] - 48)) {
				return (11);
			}
			
			return (0);
		}

		/// <summary>
		/// Returns the formatted license text and discards the key that was read.
		/// </summary>
		internal static String GetLicenseDescription (Int32 version, Type caller, ref Int32 code) {
			String licenseKey = null;
			String result = GetLicenseDetail(version, caller, ref code, ref licenseKey, true);
			return (result);
		}

		/// <summary>
		/// The encryptKey argument is not forwarded; GetLicenseDetailInternal is always called with
		/// true, a long message, and a throwaway days counter.
		/// </summary>
		internal static String GetLicenseDetail (Int32 version, Type caller, ref Int32 code, ref String licenseKey, Boolean encryptKey) {
			Int32 daysLeft = -1;
			String result = GetLicenseDetailInternal(version, caller, ref code, ref licenseKey, true, false, ref daysLeft);
			return (result);
		}
		
		/// <summary>
		/// Uses local trial and beta flags, so callers of this method never see them.
		/// </summary>
		internal static String GetLicenseDetailInternal (Int32 version, Type caller, ref Int32 code, ref String licenseKey, Boolean encryptKey, Boolean shortMessage, ref Int32 daysLeft) {
			Boolean isTrial = false;
			Boolean isBeta = false;
			
			String result = BuildLicenseMessage(version, caller, ref code, ref licenseKey, true, shortMessage, ref daysLeft, ref isTrial, ref isBeta);
			return (result);
		}

		/// <summary>
		/// Reads the license under a fixed HKEY_LOCAL_MACHINE path using the primary key. code is
		/// assigned before any throw, and isTrial is set from byte 5 even on failure. isBeta is
		/// never written here and keeps the caller's value.
		/// </summary>
		internal static String BuildLicenseMessage (Int32 version, Type caller, ref Int32 code, ref String licenseKey, Boolean encryptKey, Boolean shortMessage, ref Int32 daysLeft, ref Boolean isTrial, ref Boolean isBeta) {
			String message = "";
			Byte[] key = new Byte [16];
			FillPrimaryKey(key);
			
			daysLeft = -1;
			Byte[] licenseBytes = null;
			code = ReadVersionedLicense("SOFTWARE\\CData\\RT\\LGRMA", key, version, ref licenseKey, ref licenseBytes);
			isTrial = ((licenseBytes != null) && (licenseBytes.Length > 5) && (MachineIdProvider.J(licenseBytes[5])));
			
			if (code != 0) {
				// The code becomes a letter offset from 'A': 8 gives 'I', 9 gives 'J', 6 gives
				// 'G'. The letter appears in both the message and the exception.code property.
				Char codeLetter = (Char)(65 + code);
				String nodeId = MachineIdProvider.O();
				String productName = "CData ADO.NET Provider for Microsoft Power BI XMLA 2025";
				String website = "www.licensing.example";
				String supportEmail = "support@licensing.example";
				switch(code) {
					case 8:
						message = @"This system contains a license for {0} that has been installed but not activated.  You must run setup in order to activate the license on this system [code: {3} nodeid: {4}].";
						break;
					case 9:
						message = @"This system contains a trial license for {0} that has expired.  Please visit {1} or email {2} for information on purchasing a license or extending your trial [code: {3} nodeid: {4}].";
						break;
					default:
						// Only codes other than 8 and 9 honor shortMessage, which drops the
						// product, contact and node-id details.
						if (shortMessage) {
							message = @"Could not find a valid license.";
						}
						else {
							message = @"Could not find a valid license for using {0} on this system.  To obtain a trial license, please visit {1} or email {2} [code: {3} nodeid: {4}].";
						}
						
						break;
				}
				
				throw DriverErrors.CreateFromRecord(ExceptionMessageBuilder.W(message, productName, website, supportEmail, codeLetter, nodeId).WithProperty("exception.code", "LicenseException:"+codeLetter).Build());
			}
			
			// daysLeft is assigned only on success, so when the method throws, callers still see
			// the -1 set at the start.
			daysLeft = MachineIdProvider.gL(licenseBytes);
			String result;
			// When encryptKey is false, a trial license reports its remaining days and any other
			// license returns the raw key.
			if (!encryptKey) {
				if (MachineIdProvider.J(licenseBytes[5])) {
					result = ("EXPIRING TRIAL [" + daysLeft + " DAYS LEFT]");
				}
				else {
					result = licenseKey;
				}
				
			}
			else {
				// When encryptKey is true, null is returned on Windows CE, for trial licenses, and
				// when H rejects byte 5.
				if (Environment.OSVersion.Platform == PlatformID.WinCE) {
					result = null;
				}
				else {
					if (MachineIdProvider.J(licenseBytes[5])) {
						result = null;
					}
					else {
						if (!MachineIdProvider.H(licenseBytes[5])) {
							result = null;
						}
						else {
							Byte[] cipherKey = new Byte[16];
							FillSecondaryKey(cipherKey);
							
							Byte[] output = new Byte[129];
							// The key is padded with spaces and a NUL terminator, encrypted with
							// the secondary key into a 129-byte buffer, and the first 128 bytes
							// are converted to text by H.
							String s = licenseKey + "                                           " + ((char)0);
							MachineIdProvider.S(output, wvb.P(s), cipherKey);
							result = MachineIdProvider.H(output,0,128);
						}
					}
				}
			}
			
			return (result);
		}

		/// <summary>
		/// Never throws: any license failure is swallowed, and the flags and codes already written
		/// decide the text. For example, an expired trial throws code 9 with isTrial already set
		/// and daysLeft still -1, which gives "Limited Trial Version - EXPIRED".
		/// </summary>
		internal static String GetLicenseStatusText () {
			String licenseKey = null;
			Boolean isTrial = false;
			Boolean isBeta = false;
			Int32 code = -1;
			Int32 daysLeft = -1;
			try {
				BuildLicenseMessage(0, null, ref code, ref licenseKey, false, false, ref daysLeft, ref isTrial, ref isBeta);
			}
			catch (Exception) {
			}
			
			if (isBeta) {
				if (daysLeft > 0) {
					return ("Limited Beta Version - EXPIRING BETA [" + daysLeft + " DAYS LEFT]");
				}
				else {
					return ("Limited Beta Version - EXPIRED");
				}
				
			}
			else {
				if (isTrial) {
					if (daysLeft > 0) {
						return ("Limited Trial Version - EXPIRING TRIAL [" + daysLeft + " DAYS LEFT]");
					}
					else {
						return ("Limited Trial Version - EXPIRED");
					}
					
				}
				else {
					// code is 0 only after a successful read. A failure thrown before code is
					// assigned leaves it at -1, which also yields "No License".
					if (code == 0) {
						String productName = LookupProductName(licenseKey);
						if (productName != null) {
							return (productName);
						}
						else {
							return ("Unknown License");
						}
						
					}
					else {
						return ("No License");
					}
					
				}
				
			}
			
		}

		/// <summary>
		/// Needs a key longer than 10 characters. It takes 5 characters starting at index 5, or at
		/// index 11 when characters 6 and 7 are "SU" or "ZU".
		/// </summary>
		internal static String LookupProductName (String licenseKey) {
			Int32 start = 5;
			Int32 length = 5;
			if (licenseKey != null && licenseKey.Length > start + length) {
				// Pairs of a product code followed by its description. Lookup returns the first
				// match, so a code listed twice resolves to its earlier entry.
				String[] products = new String[]{"ANXRF","SINGLE DEVELOPER SUBSCRIPTION - ROYALTY-FREE LICENSE","FNXRF","SINGLE DEVELOPER SUBSCRIPTION - ROYALTY-FREE LICENSE","CNXRF","SINGLE DEVELOPER SUBSCRIPTION - ROYALTY-FREE LICENSE","AYSTD","SINGLE DEVELOPER SUBSCRIPTION - INTERNAL DISTRIBUTION","APSTD","SINGLE DEVELOPER - INTERNAL DISTRIBUTION","AYPRO","SINGLE DEVELOPER SUBSCRIPTION - ROYALTY FREE","AYENT","CLOUD SUBSCRIPTION - ENTERPRISE EDITION","SPENT","SINGLE MACHINE - ENTERPRISE EDITION","SPPRO","SINGLE MACHINE - PROFESSIONAL EDITION","SPSTD","SINGLE MACHINE - STANDARD EDITION","SU001","1 USER LICENSE","SU005","5 USER LICENSE","SU010","10 USER LICENSE","SU025","25 USER LICENSE","SU050","50 USER LICENSE","SU100","100 USER LICENSE","SU999","UNLIMITED USER LICENSE","SPSTR","SINGLE MACHINE - STARTER EDITION","SYSTR","SINGLE MACHINE SUBSCRIPTION - STARTER EDITION","AYSTR","CLOUD SUBSCRIPTION - STARTER EDITION","SYBAS","SINGLE MACHINE SUBSCRIPTION - BASIC EDITION","SYENT","SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION","SYFRE","FREE SINGLE MACHINE LICENSE","SYPRO","SINGLE MACHINE SUBSCRIPTION - PROFESSIONAL EDITION","SYSRV","SINGLE SERVER SUBSCRIPTION","AYSRV","SINGLE SERVER CLOUD SUBSCRIPTION","S1SRV","SINGLE SERVER LICENSE","SYSTD","SINGLE MACHINE SUBSCRIPTION - STANDARD EDITION","SYCOM","SINGLE MACHINE SUBSCRIPTION - COMMUNITY EDITION","UESUB","ENTERPRISE SUBSCRIPTION - SINGLE USER","UPSUB","PROFESSIONAL SUBSCRIPTION - SINGLE USER","VNXRF","ROYALTY-FREE LICENSE - PERPETUAL RUNTIME","DNXRF","SINGLE DEVELOPER SUBSCRIPTION - ROYALTY-FREE LICENSE","ARF4D","FOUR DEVELOPER SUBSCRIPTION - ROYALTY-FREE LICENSE","DRF4D","FOUR DEVELOPER SUBSCRIPTION - ROYALTY-FREE LICENSE","SYE01","SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION (10 CONNECTIONS)","SYE02","SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION (20 CONNECTIONS)","SYE05","SINGLE MACHINE SUBSCRIPTION - ENTERPRISE EDITION (50 CONNECTIONS)","AYE01","CLOUD SUBSCRIPTION - ENTERPRISE EDITION (10 CONNECTIONS)","AYE02","CLOUD SUBSCRIPTION - ENTERPRISE EDITION (20 CONNECTIONS)","AYE05","CLOUD SUBSCRIPTION - ENTERPRISE EDITION (50 CONNECTIONS)","AYPRF","CLOUD SUBSCRIPTION - PROFESSIONAL EDITION","AYSTA","CLOUD SUBSCRIPTION - STANDARD EDITION","M1SRV","CLOUD LICENSE","MYAPT","FREE 1 PORT SUBSCRIPTION","MYENT","CLOUD SUBSCRIPTION - ENTERPRISE EDITION","MYPRO","CLOUD SUBSCRIPTION - PROFESSIONAL EDITION","MYPRT","FREE 1 AS2 PORT SUBSCRIPTION","SC001","1 CONNECTION LICENSE","SC002","2 CONNECTION LICENSE","SC005","5 CONNECTION LICENSE","SC010","10 CONNECTION LICENSE","SC025","25 CONNECTION LICENSE","SC050","50 CONNECTION LICENSE","SC100","100 CONNECTION LICENSE","SC999","UNLIMITED CONNECTION LICENSE","SFREE","FREE SINGLE MACHINE LICENSE","SH001","1 HOST LICENSE","SH002","2 HOST LICENSE","SH005","5 HOST LICENSE","SH010","10 HOST LICENSE","SH025","25 HOST LICENSE","SH050","50 HOST LICENSE","SH100","100 HOST LICENSE","SH999","UNLIMITED HOST LICENSE","SM002","2 MACHINE LICENSE","SM005","5 MACHINE LICENSE","SM010","10 MACHINE LICENSE","SM025","25 MACHINE LICENSE","SM050","50 MACHINE LICENSE","SM100","100 MACHINE LICENSE","SM250","250 MACHINE LICENSE","SM500","500 MACHINE LICENSE","SM999","1000 MACHINE LICENSE","EM002","2 MACHINE LICENSE","EM005","5 MACHINE LICENSE","EM010","10 MACHINE LICENSE","EM025","25 MACHINE LICENSE","EM050","50 MACHINE LICENSE","EM100","100 MACHINE LICENSE","EM250","250 MACHINE LICENSE","EM500","500 MACHINE LICENSE","EM999","1000 MACHINE LICENSE","SN001","SINGLE SERVER LICENSE - 1 CONNECTION","SN005","SINGLE SERVER LICENSE - 5 CONNECTIONS","SN010","SINGLE SERVER LICENSE - 10 CONNECTIONS","SN025","SINGLE SERVER LICENSE - 25 CONNECTIONS","SN050","SINGLE SERVER LICENSE - 50 CONNECTIONS","SN100","SINGLE SERVER LICENSE - 100 CONNECTIONS","SN999","SINGLE SERVER LICENSE - UNLIMITED CONNECTIONS","EN001","SINGLE SERVER LICENSE - 1 CONNECTION","EN005","SINGLE SERVER LICENSE - 5 CONNECTIONS","EN010","SINGLE SERVER LICENSE - 10 CONNECTIONS","EN025","SINGLE SERVER LICENSE - 25 CONNECTIONS","EN050","SINGLE SERVER LICENSE - 50 CONNECTIONS","EN100","SINGLE SERVER LICENSE - 100 CONNECTIONS","EN999","SINGLE SERVER LICENSE - UNLIMITED CONNECTIONS","SP001","1 PORT LICENSE","SP002","2 PORT LICENSE","SP005","5 PORT LICENSE","SP010","10 PORT LICENSE","SP025","25 PORT LICENSE","SP050","50 PORT LICENSE","SP100","100 PORT LICENSE","SP999","UNLIMITED PORT LICENSE","SY001","1 CONNECTION SUBSCRIPTION","SY002","2 CONNECTION SUBSCRIPTION","SY005","5 CONNECTION SUBSCRIPTION","SY010","10 CONNECTION SUBSCRIPTION","SY025","25 CONNECTION SUBSCRIPTION","SY050","50 CONNECTION SUBSCRIPTION","SY100","100 CONNECTION SUBSCRIPTION","SY999","UNLIMITED CONNECTION SUBSCRIPTION","SYLSR","SINGLE MACHINE SUBSCRIPTION - LEGACY STARTER EDITION","SYLSD","SINGLE MACHINE SUBSCRIPTION - LEGACY STANDARD EDITION","AYLSR","CLOUD SUBSCRIPTION - LEGACY STARTER EDITION","AYLSD","CLOUD SUBSCRIPTION - LEGACY STANDARD EDITION","SPLSR","SINGLE MACHINE - LEGACY STARTER EDITION","SPLSD","SINGLE MACHINE - LEGACY STANDARD EDITION","MYFRE","FREE SINGLE SERVER SUBSCRIPTION (CORE EDITION)","MCFRE","FREE SINGLE SERVER LICENSE (CORE EDITION)","MTAPT","FREE 1 PORT LICENSE (MFT EDITION)","SY1SV","SINGLE SERVER SUBSCRIPTION (CORE ENTERPRISE EDITION)","AY1SV","SINGLE SERVER CLOUD SUBSCRIPTION (CORE ENTERPRISE EDITION)","PY4CP","4 CPU SUBSCRIPTION (CORE ENTERPRISE EDITION)","SC1SV","SINGLE SERVER LICENSE (CORE ENTERPRISE EDITION)","AC1SV","SINGLE SERVER CLOUD LICENSE (CORE ENTERPRISE EDITION)","ST001","1 CONNECTION LICENSE (MFT EDITION)","ST010","10 CONNECTION LICENSE (MFT EDITION)","ST999","UNLIMITED CONNECTION LICENSE (MFT EDITION)","AT001","1 CONNECTION CLOUD LICENSE (MFT EDITION)","AT010","10 CONNECTION CLOUD LICENSE (MFT EDITION)","AT999","UNLIMITED CONNECTION CLOUD LICENSE (MFT EDITION)","SE001","1 CONNECTION LICENSE (EDI EDITION)","SE010","10 CONNECTION LICENSE (EDI EDITION)","SE999","UNLIMITED CONNECTION LICENSE (EDI EDITION)","AE001","1 CONNECTION CLOUD LICENSE (EDI EDITION)","AE010","10 CONNECTION CLOUD LICENSE (EDI EDITION)","AE999","UNLIMITED CONNECTION CLOUD LICENSE (EDI EDITION)","SA001","1 CONNECTION LICENSE (ENTERPRISE EDITION)","SA010","10 CONNECTION LICENSE (ENTERPRISE EDITION)","SA025","25 CONNECTION LICENSE (ENTERPRISE EDITION)","SA100","100 CONNECTION LICENSE (ENTERPRISE EDITION)","SA999","UNLIMITED CONNECTION LICENSE (ENTERPRISE EDITION)","AA001","1 CONNECTION CLOUD LICENSE (ENTERPRISE EDITION)","AA010","10 CONNECTION CLOUD LICENSE (ENTERPRISE EDITION)","AA999","UNLIMITED CONNECTION CLOUD LICENSE (ENTERPRISE EDITION)","A1110","PREMIUM SUPPORT - SINGLE DEVELOPER","A1SUB","SUBSCRIPTION LICENSE - SINGLE DEVELOPER","A1TPR","SINGLE TRADING PARTNER ROYALTY-FREE LICENSE","AENTP","ENTERPRISE LICENSE","AINDI","INDIE LICENSE","ARFSG","SINGLE GATEWAY - ROYALTY-FREE","ASITE","SITE LICENSE","ATEAM","TEAM LICENSE","ASRRF","ROYALTY-FREE LICENSE - SERVER DEPLOYMENT","AY001","1 CONNECTION CLOUD SUBSCRIPTION","AY002","2 CONNECTION CLOUD SUBSCRIPTION","AY005","5 CONNECTION CLOUD SUBSCRIPTION","AY010","10 CONNECTION CLOUD SUBSCRIPTION","AY025","25 CONNECTION CLOUD SUBSCRIPTION","AY050","50 CONNECTION CLOUD SUBSCRIPTION","AY100","100 CONNECTION CLOUD SUBSCRIPTION","AY999","UNLIMITED CONNECTION CLOUD SUBSCRIPTION","B1CPU","SINGLE CPU SERVER LICENSE (*)","B2CPU","TWO CPU SERVER LICENSE (*)","B4CPU","FOUR CPU SERVER LICENSE (*)","B8CPU","EIGHT CPU SERVER LICENSE (*)","BXCPU","SINGLE SERVER LICENSE (UNLIMITED CPUs) (*)","C0000","SINGLE COMPONENT LICENSE","F0000","SINGLE COMPONENT LICENSE","P1CPU","SINGLE CPU SERVER LICENSE","P1DEV","SINGLE DEVELOPER LICENSE - NO DEPLOYMENT","P1MAC","SINGLE WORKSTATION LICENSE","P1TPR","SINGLE TRADING PARTNER LICENSE","P2CPU","TWO CPU SERVER LICENSE","P2STD","BIZTALK STANDARD LICENSE","P4CPU","FOUR CPU SERVER LICENSE","P8CPU","EIGHT CPU SERVER LICENSE","PSTRT","STARTER PACK LICENSE","S1CPU","SINGLE CPU LICENSE","S1DEV","SINGLE DEVELOPER LICENSE - NO DEPLOYMENT","S1DSK","SINGLE DEVELOPER NO DEPLOYMENT - DESKTOP LICENSE","S1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","S1MAC","SINGLE MACHINE LICENSE","S1MER","SINGLE MERCHANT LICENSE","S1PER","PERSONAL LICENSE","S1SRG","SINGLE GATEWAY - SINGLE SERVER","S1SUB","SINGLE SERVER LICENSE - UNLIMITED CONNECTIONS","E1SUB","SINGLE SERVER LICENSE - UNLIMITED CONNECTIONS","S2SRV","2 SERVER LICENSE","SR001","1 USER LICENSE WITH REMOTE ACCESS","SR005","5 USER LICENSE WITH REMOTE ACCESS","SR010","10 USER LICENSE WITH REMOTE ACCESS","SR025","25 USER LICENSE WITH REMOTE ACCESS","SR050","50 USER LICENSE WITH REMOTE ACCESS","SR100","100 USER LICENSE WITH REMOTE ACCESS","SR999","UNLIMITED USER LICENSE WITH REMOTE ACCESS","E1DEV","SINGLE DEVELOPER LICENSE - NO DEPLOYMENT","E1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","E1SRV","SINGLE SERVER LICENSE","E1DSK","SINGLE DEVELOPER NO DEPLOYMENT - DESKTOP LICENSE;","E1MAC","SINGLE MACHINE LICENSE","EM010","10 MACHINE LICENSE","T1DEV","SINGLE DEVELOPER LICENSE - NO DEPLOYMENT","T1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","T1SRV","SINGLE SERVER LICENSE","T1DSK","SINGLE DEVELOPER NO DEPLOYMENT - DESKTOP LICENSE;","T1MAC","SINGLE MACHINE LICENSE","G1DEV","SINGLE DEVELOPER LICENSE - NO DEPLOYMENT","G1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","G1SRV","SINGLE SERVER LICENSE","G1DSK","SINGLE DEVELOPER NO DEPLOYMENT - DESKTOP LICENSE;","G1MAC","SINGLE MACHINE LICENSE","S1DWK","SINGLE DEVELOPMENT WORKSTATION","E1DWK","SINGLE DEVELOPMENT WORKSTATION","T0000","SINGLE PROTOCOL LICENSE","G0000","SINGLE PROTOCOL LICENSE","Y0000","ONE YEAR SUBSCRIPTION","A1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","F1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","C1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","D1NTR","SINGLE DEVELOPER LICENSE - INTERNAL DEPLOYMENT ONLY","SSDEV","SSIS DEVELOPMENT LICENSE","DYSTD","SINGLE SERVER SUBSCRIPTION"};
				if (licenseKey.Length > 6 && (licenseKey[6] == 'S' || licenseKey[6] == 'Z') && licenseKey[7] == 'U') {
					start = 11;
				}
				
				String productCode = licenseKey.Substring(start, length);
				for (int z = 0; z < products.Length; z = z + 2) {
					// For example, a product code of "SPPRO" returns "SINGLE MACHINE -
					// PROFESSIONAL EDITION"; no match returns null.
					if (StringHelper.IsKeyMatch(products[z], productCode)) {
						return (products[z + 1]);
					}
				}
			}
			
			return (null);
		}

		/// <summary>
		/// Returns false for every input, including null.
		/// </summary>
		private static Boolean IsSerialAccepted (String serial) {
			Boolean accepted = false;
			return (accepted);
		}
	}
}
