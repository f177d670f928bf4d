// Stand-in instrument, a plain stand-in for the RS232 instruments the kit talks to; not part of
// the kit. For each port name given (COM1, COM2, ...) it opens a pseudo-terminal, links the name in
// the working folder to the slave side (Mono opens a SerialPort named COM3 as the file COM3) and
// answers on the master side. Each port keeps a process value PV and a setpoint SP as raw numbers:
//   plain text, a line ending in CR: "PV?" -> "PV=<pv>" CR, "SP?" -> "SP=<sp>" CR, "SP=<n>" sets SP;
//   Modbus RTU at address 1 (or the one given with -a N): function 3 reads, 6 and 16 write holding
//   registers 0 = PV and 1 = SP as 16-bit integers, 2-3 = PV and 4-5 = SP as 32-bit floats, high
//   word first. A frame whose CRC does not check, or for another address, gets no answer.
// Each PV read moves PV a quarter of the way toward SP. Answers leave at the baud rate the program
// set on the port, ten bit times a byte. It stops when its parent ends or on
// SIGTERM/SIGINT, and removes its links.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;

class Instrument
{
	[DllImport("libc", SetLastError = true)] static extern int posix_openpt(int flags);
	[DllImport("libc")] static extern int grantpt(int fd);
	[DllImport("libc")] static extern int unlockpt(int fd);
	[DllImport("libc")] static extern IntPtr ptsname(int fd);
	[DllImport("libc", SetLastError = true)] static extern int open(string path, int flags);
	[DllImport("libc")] static extern int tcgetattr(int fd, byte[] termios);
	[DllImport("libc")] static extern int tcsetattr(int fd, int when, byte[] termios);
	[DllImport("libc")] static extern void cfmakeraw(byte[] termios);
	[DllImport("libc")] static extern uint cfgetospeed(byte[] termios);
	[DllImport("libc")] static extern int poll(int[] fds, UIntPtr count, int timeout);
	[DllImport("libc")] static extern IntPtr read(int fd, byte[] buffer, UIntPtr count);
	[DllImport("libc")] static extern IntPtr write(int fd, byte[] buffer, UIntPtr count);
	[DllImport("libc")] static extern int getppid();

	const int O_RDWR = 2, O_NOCTTY = 0x100;
	static byte address = 1;
	static volatile bool stopping;

	readonly string link;
	readonly int master, slave;
	// The baud rates by their termios codes B0 to B38400; faster codes are sent unpaced.
	static readonly int[] Rates = { 0, 50, 75, 110, 134, 150, 200, 300, 600, 1200, 1800, 2400, 4800, 9600, 19200, 38400 };
	double pv = 200, sp = 250;

	Instrument(string name)
	{
		master = posix_openpt(O_RDWR | O_NOCTTY);
		if (master < 0 || grantpt(master) != 0 || unlockpt(master) != 0)
			throw new IOException("no pseudo-terminal for " + name);
		string slavePath = Marshal.PtrToStringAnsi(ptsname(master));
		// The instrument keeps the slave side open itself, in raw mode, so the master never reads
		// end-of-file between the program's transactions.
		slave = open(slavePath, O_RDWR | O_NOCTTY);
		var termios = new byte[256];
		tcgetattr(slave, termios);
		cfmakeraw(termios);
		tcsetattr(slave, 0, termios);
		link = Path.GetFullPath(name);
		if (File.Exists(link) || Syscall.readlink(link, new StringBuilder(256)) >= 0) File.Delete(link);
		Syscall.symlink(slavePath, link);
	}

	static int Main(string[] args)
	{
		var names = new List<string>();
		for (int i = 0; i < args.Length; i++)
		{
			if (args[i] == "-a") address = byte.Parse(args[++i]);
			else names.Add(args[i]);
		}
		int parent = getppid();
		var ports = new List<Instrument>();
		foreach (string name in names)
		{
			var port = new Instrument(name);
			ports.Add(port);
			new Thread(port.Serve) { IsBackground = true }.Start();
		}
		Console.WriteLine("instrument on " + string.Join(" ", names));
		var signals = new[] { new UnixSignal(Signum.SIGTERM), new UnixSignal(Signum.SIGINT) };
		while (UnixSignal.WaitAny(signals, 250) == 250 && getppid() == parent) { }
		stopping = true;
		foreach (var port in ports) File.Delete(port.link);
		return 0;
	}

	void Serve()
	{
		var frame = new List<byte>();
		var buffer = new byte[256];
		while (!stopping)
		{
			var fds = new[] { master, 1 };
			if (poll(fds, (UIntPtr)1, 100) <= 0)
			{
				frame.Clear();	// a pause ends whatever was not a whole request
				continue;
			}
			int n = (int)read(master, buffer, (UIntPtr)buffer.Length);
			if (n <= 0) { Thread.Sleep(100); continue; }
			for (int i = 0; i < n; i++) frame.Add(buffer[i]);
			byte[] answer = frame[0] >= 0x20 ? Text(frame) : Modbus(frame);
			if (answer != null) Send(answer);
		}
	}

	void Send(byte[] answer)
	{
		var termios = new byte[256];
		tcgetattr(slave, termios);
		uint code = cfgetospeed(termios);
		int rate = code > 0 && code < Rates.Length ? Rates[code] : 0;
		if (rate == 0) { write(master, answer, (UIntPtr)answer.Length); return; }
		foreach (byte b in answer)
		{
			write(master, new[] { b }, (UIntPtr)1);
			Thread.Sleep(10000 / rate);
		}
	}

	// Plain text: a whole line is taken when its CR has come.
	byte[] Text(List<byte> frame)
	{
		if (frame[frame.Count - 1] != '\r') return null;
		string line = Encoding.ASCII.GetString(frame.ToArray(), 0, frame.Count - 1);
		frame.Clear();
		lock (this)
		{
			if (line == "PV?") return Encoding.ASCII.GetBytes("PV=" + Number(ReadPV()) + "\r");
			if (line == "SP?") return Encoding.ASCII.GetBytes("SP=" + Number(sp) + "\r");
			double value;
			if (line.StartsWith("SP=") && double.TryParse(line.Substring(3), NumberStyles.Float, CultureInfo.InvariantCulture, out value))
				sp = value;
		}
		return null;
	}

	static string Number(double value) => value.ToString("0.###", CultureInfo.InvariantCulture);

	double ReadPV()
	{
		double value = pv;
		pv += (sp - pv) / 4;
		return value;
	}

	// Modbus RTU: a whole frame is taken when its length, given by the function, has come.
	byte[] Modbus(List<byte> frame)
	{
		if (frame.Count < 2) return null;
		int length = frame[1] == 3 || frame[1] == 6 ? 8 : frame[1] == 16 && frame.Count >= 7 ? 9 + frame[6] : 0;
		if (frame[1] == 16 && length == 0) return null;
		if (length == 0) { frame.Clear(); return null; }
		if (frame.Count < length) return null;
		byte[] request = frame.GetRange(0, length).ToArray();
		frame.Clear();
		ushort crc = Crc(request, length - 2);
		if (request[0] != address || request[length - 2] != (crc & 0xFF) || request[length - 1] != crc >> 8) return null;
		int start = request[2] << 8 | request[3];
		lock (this)
		{
			ushort[] registers = Registers();
			if (request[1] == 3)
			{
				int count = request[4] << 8 | request[5];
				if (start <= 0 && start + count > 0 || start <= 3 && start + count > 2) ReadPV();
				var answer = new List<byte> { address, 3, (byte)(count * 2) };
				for (int r = start; r < start + count; r++)
				{
					ushort value = r < registers.Length ? registers[r] : (ushort)0;
					answer.Add((byte)(value >> 8));
					answer.Add((byte)value);
				}
				return WithCrc(answer);
			}
			var written = new Dictionary<int, ushort>();
			if (request[1] == 6) written[start] = (ushort)(request[4] << 8 | request[5]);
			else
				for (int w = 0; w < (request[4] << 8 | request[5]); w++)
					written[start + w] = (ushort)(request[7 + 2 * w] << 8 | request[8 + 2 * w]);
			foreach (var pair in written)
				if (pair.Key < registers.Length) registers[pair.Key] = pair.Value;
			if (written.ContainsKey(0)) pv = (short)registers[0];
			if (written.ContainsKey(1)) sp = (short)registers[1];
			if (written.ContainsKey(2) || written.ContainsKey(3)) pv = Float(registers[2], registers[3]);
			if (written.ContainsKey(4) || written.ContainsKey(5)) sp = Float(registers[4], registers[5]);
			return WithCrc(new List<byte>(request).GetRange(0, 6));
		}
	}

	ushort[] Registers()
	{
		byte[] p = BitConverter.GetBytes((float)pv), s = BitConverter.GetBytes((float)sp);
		return new[] { (ushort)Int16(pv), (ushort)Int16(sp),
			(ushort)(p[3] << 8 | p[2]), (ushort)(p[1] << 8 | p[0]),
			(ushort)(s[3] << 8 | s[2]), (ushort)(s[1] << 8 | s[0]) };
	}

	static short Int16(double value) => (short)Math.Max(short.MinValue, Math.Min(short.MaxValue, Math.Round(value)));

	static double Float(ushort high, ushort low) =>
		BitConverter.ToSingle(new[] { (byte)low, (byte)(low >> 8), (byte)high, (byte)(high >> 8) }, 0);

	static byte[] WithCrc(List<byte> frame)
	{
		ushort crc = Crc(frame.ToArray(), frame.Count);
		frame.Add((byte)crc);
		frame.Add((byte)(crc >> 8));
		return frame.ToArray();
	}

	// CRC-16 as Modbus RTU uses it, worked bit by bit: start 0xFFFF, reflected polynomial 0xA001.
	static ushort Crc(byte[] data, int count)
	{
		ushort crc = 0xFFFF;
		for (int i = 0; i < count; i++)
		{
			crc ^= data[i];
			for (int bit = 0; bit < 8; bit++)
				crc = (crc & 1) != 0 ? (ushort)(crc >> 1 ^ 0xA001) : (ushort)(crc >> 1);
		}
		return crc;
	}
}
