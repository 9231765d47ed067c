/*
 * Runs a firmware update over a serial port with no user input. The command line supplies a port
 * name and an Intel HEX file path; the file is parsed into an in-memory flash image, the port is
 * opened at 38400 baud, and the device then drives the transfer. Comm1_DataReceived reacts to
 * single command bytes from the device: it answers handshakes, records page and memory sizes, and
 * sends flash pages or EEPROM bytes one at a time through SendFlashPage and SendEEpromByte, which
 * share the PagePtr, BytePtr, MemType and Retry fields with it. Serial events arrive off the UI
 * thread, so screen updates go through Invoke-based helpers. Success and the error paths end
 * through DoThings("load"), which starts a one-second timer whose tick exits the application; on
 * success an empty OK.dat is written beside the executable first.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.IO;

namespace CFUpdater
{
    public partial class frmMain : Form
    {
        public bool IsUpdated;

        /// <summary>
        /// Boot section size in bytes, set from the device's 'a' to 'f' replies (0x80 up to
        /// 0x1000).
        /// </summary>
        private int BootSizeInt;

        /// <summary>
        /// Serial port name taken from the first command-line argument, for example COM3; CommSetup
        /// applies it to Comm1.
        /// </summary>
        private string Commval;

        /// <summary>
        /// Next EEPROM address to send. SendEEpromByte may move it past unused addresses, and
        /// Comm1_DataReceived adds one after each send, so after a send it points one past the byte
        /// just written.
        /// </summary>
        private int BytePtr;

        /// <summary>
        /// EEPROM image indexed by absolute address; FillEEprom sets all 0x20000 entries to 0xFF
        /// before loading data records.
        /// </summary>
        private byte[] EEprom;

        /// <summary>
        /// Highest and lowest EEPROM addresses that received data; FillEEprom starts them at 0 and
        /// 0xFFFF so the first data record replaces both.
        /// </summary>
        private int EEpromMax;

        private int EEpromMin;

        /// <summary>
        /// Path read by FillEEprom; while it is empty the FileStream constructor throws, so
        /// FillEEprom returns false.
        /// </summary>
        private string EEpromFileNameHex = "";
        
        /// <summary>
        /// EEPROM size reported by the device through '.' to '4'; a value above zero turns on the
        /// progress bar during EEPROM sends.
        /// </summary>
        private int EEpromSizeInt;

        /// <summary>
        /// Marks which EEPROM addresses appeared in a data record, so SendEEpromByte can skip the
        /// others instead of writing 0xFF filler.
        /// </summary>
        private bool[] EEpromUse;
        
        /// <summary>
        /// Flash image indexed by absolute address; bytes below 0x20000 that the hex file does not
        /// cover are 0xFF, so partly filled pages go out padded with 0xFF.
        /// </summary>
        private byte[] Flash;

        /// <summary>
        /// Flash hex path, rebuilt in frmMain_Load from the command-line arguments that follow the
        /// port name.
        /// </summary>
        private string FlashFileNameHex = "";

        /// <summary>
        /// Highest flash address written by a data record; SendFlashPage compares page starts
        /// against it to find the end.
        /// </summary>
        private int FlashMax;

        private int FlashMin;

        private int FlashSizeInt;

        /// <summary>
        /// 'F' while flash pages are sent and 'E' while EEPROM bytes are; it decides whether '!'
        /// and '@' act on PagePtr or BytePtr. Before '&gt;' or ')' arrives it is '\0', so '!' and
        /// '@' do nothing.
        /// </summary>
        private char MemType;

        /// <summary>
        /// Index of the next flash page; its byte offset in Flash is PagePtr * PageSizeInt.
        /// </summary>
        private int PagePtr;

        /// <summary>
        /// Flash page size in bytes, set by the device's 'Q', 'R', 'S', 'T' or 'V' reply; it must
        /// be set before the first '!' so pages have a length.
        /// </summary>
        private int PageSizeInt;

        private bool Reg;

        /// <summary>
        /// Startup directory with a trailing backslash, used by CreateOK.
        /// </summary>
        private string AppPath;

        /// <summary>
        /// Count of '@' resend requests since the last '&gt;' or ')'. It is not reset per page, so
        /// the fourth resend in a session aborts the update.
        /// </summary>
        private int Retry;

        public frmMain()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Converts one hex digit to its value, so 'C' or 'c' gives 12; any other character gives 0
        /// rather than an error.
        /// </summary>
        private byte ASCIItoHEX(char ch)
        {
            if ((ch >= '0') && (ch <= '9'))
            {
                return (byte)(ch - 48);
            }
            if ((ch >= 'A') && (ch <= 'F'))
            {
                return (byte)(ch - 'A' + 10);
            }
            if ((ch >= 'a') && (ch <= 'f'))
            {
                return (byte)(ch - 'a' + 10);
            }
            return 0;
        }

        /// <summary>
        /// Wraps one byte in a one-element array, because SerialPort.Write takes a buffer with an
        /// offset and a count.
        /// </summary>
        private byte[] ByteToByteArray(byte val)
        {
            byte[] buffer = new byte[1];
            buffer[0] = val;
            return buffer;
        }

        /// <summary>
        /// Opens Comm1 on the port named by Commval at 38400 baud. Close comes first because
        /// SerialPort rejects a new PortName while open. On failure the exception message is shown,
        /// the delayed exit starts and false is returned.
        /// </summary>
        private bool CommSetup()
        {
            this.Comm1.Close();
            this.Comm1.PortName = this.Commval;
            this.Comm1.BaudRate = 38400;
            try
            {
                this.Comm1.Open();
                this.Comm1.RtsEnable = false;
                this.Comm1.DtrEnable = false;
                // Mono's SerialPort never raises DataReceived, so there the waiting bytes are polled.
                if (Type.GetType("Mono.Runtime") != null) new System.Threading.Thread(PollComm) { IsBackground = true }.Start();
                return true;
            }
            catch (Exception exception)
            {
                SetStatusText(exception.Message);
                DoThings("load");
                return false;
            }
        }

        /// <summary>
        /// Under Mono only: calls Comm1_DataReceived whenever bytes are waiting, while the port is open.
        /// </summary>
        private void PollComm()
        {
            while (this.Comm1.IsOpen)
            {
                // Passes null event args, which Comm1_DataReceived never reads. The 10 ms sleep
                // keeps the loop from spinning, and the loop ends by itself once the port closes.
                if (this.Comm1.BytesToRead > 0) Comm1_DataReceived(this.Comm1, null);
                System.Threading.Thread.Sleep(10);
            }
        }

        private void CommWriteByte(byte val)
        {
            this.Comm1.Write(this.ByteToByteArray(val), 0, 1);
        }

        /// <summary>
        /// Sends the low eight bits of the character as one byte, so only characters below 256 go
        /// out unchanged.
        /// </summary>
        private void CommWriteChar(char val)
        {
            this.Comm1.Write(this.ByteToByteArray((byte)val), 0, 1);
        }

        /// <summary>
        /// Parses the Intel HEX file at EEpromFileNameHex into EEprom and EEpromUse and tracks
        /// EEpromMin and EEpromMax. It returns false if the file cannot be opened, a line does not
        /// start with ':', a record address is above 0x1000 or a checksum does not match. It
        /// returns true at an end-of-file record or at the end of the stream. Unlike FillFlash, it
        /// shows no status on a checksum error.
        /// </summary>
        private bool FillEEprom()
        {
            int i;
            StreamReader reader;
            int index = 0;
            char[] chArray = new char[512];
            string str = "";
            int lineNumber = 0;
            int offset = 0;
            byte checksum = 0;
            byte byteCount = 0;
            byte addressHigh = 0;
            byte addressLow = 0;
            byte recordType = 0;
            int address = 0;
            byte fileChecksum = 0;
            try
            {
                reader = new StreamReader(new FileStream(this.EEpromFileNameHex, FileMode.Open, FileAccess.Read));
            }
            catch
            {
                return false;
            }
            if (reader == null)
            {
                return false;
            }
            lineNumber = 0;
            this.EEpromMin = 0xffff;
            this.EEpromMax = 0;
            offset = 0;
            // The buffers are fields reused between calls, so the whole range is reset before any
            // record is applied.
            for (i = 0; i < 0x20000; i++)
            {
                this.EEprom[i] = 0xff;
                this.EEpromUse[i] = false;
            }
            while (true)
            {
                checksum = 0;
                index = 0;
                str = reader.ReadLine();
                if (str == null)
                {
                    reader.Close();
                    return true;
                }
                chArray = str.ToCharArray();
                // 0x3a is ':', which starts every Intel HEX record. On an empty line this index
                // throws IndexOutOfRangeException, which this method does not catch.
                if (chArray[index++] != 0x3a)
                {
                    reader.Close();
                    return false;
                }
                // Each field is two hex digits, high nibble first: "1E" gives 1*16 + 14 = 30.
                // Every byte read except the trailing checksum is added to the running 8-bit sum.
                byteCount = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + byteCount);
                addressHigh = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + addressHigh);
                addressLow = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + addressLow);
                recordType = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + recordType);
                // The address field is big-endian: bytes 0x01 and 0x23 give 0x0123. It is added to
                // the offset set by type 2 or type 4 records.
                address = (addressHigh << 8) + addressLow;
                // Checked for every record type before the switch, so any record with an address
                // field above 0x1000 rejects the whole file.
                if (address > 0x1000)
                {
                    reader.Close();
                    return false;
                }
                switch (recordType)
                {
                    // Data record: byteCount bytes are stored from offset + address upward, and
                    // each one is added to the checksum and to the min/max range.
                    case 0:
                        if (this.EEpromMin > (offset + address))
                        {
                            this.EEpromMin = offset + address;
                        }
                        for (i = 0; i < byteCount; i++)
                        {
                            this.EEprom[(offset + address) + i] = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                            this.EEpromUse[(offset + address) + i] = true;
                            checksum = (byte)(checksum + this.EEprom[(offset + address) + i]);
                            if (this.EEpromMax < ((offset + address) + i))
                            {
                                this.EEpromMax = (offset + address) + i;
                            }
                        }
                        break;

                    // End-of-file record: parsing stops here without reading its checksum.
                    case 1:
                        reader.Close();
                        return true;

                    // Extended segment address: the 16-bit value times 16 becomes the offset, so
                    // 0x1000 gives 0x10000.
                    case 2:
                        addressHigh = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressHigh);
                        addressLow = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressLow);
                        offset = (addressHigh << 8) + addressLow;
                        offset = offset << 4;
                        break;

                    // Extended linear address: the value becomes the upper 16 bits, so 0x0001
                    // gives 0x10000.
                    case 4:
                        addressHigh = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressHigh);
                        addressLow = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressLow);
                        offset = (addressHigh << 8) + addressLow;
                        offset = offset << 0x10;
                        break;
                }
                fileChecksum = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                // A record is valid when its stored checksum is the two's complement of the byte
                // sum. For :0300300002337A1E the sum 03+00+30+00+02+33+7A is 0xE2, and 0x100 -
                // 0xE2 = 0x1E, which matches.
                checksum = (byte)(0x100 - checksum);
                if (fileChecksum != checksum)
                {
                    reader.Close();
                    return false;
                }
                lineNumber++;
            }
        }

        /// <summary>
        /// Same Intel HEX parser as FillEEprom, but it writes into Flash and tracks FlashMin and
        /// FlashMax, with no address limit and no usage map. On a checksum error it also puts the
        /// record index in the status text. frmMain_Load calls it once at start, and the '&gt;'
        /// handshake calls it again before pages are sent.
        /// </summary>
        private bool FillFlash()
        {
            int i;
            StreamReader reader;
            int index = 0;
            char[] chArray = new char[512];
            string str = "";
            int lineNumber = 0;
            int offset = 0;
            byte checksum = 0;
            byte byteCount = 0;
            byte addressHigh = 0;
            byte addressLow = 0;
            byte recordType = 0;
            int address = 0;
            byte fileChecksum = 0;
            try
            {
                reader = new StreamReader(new FileStream(this.FlashFileNameHex, FileMode.Open, FileAccess.Read));
            }
            catch
            {
                return false;
            }
            if (reader == null)
            {
                return false;
            }
            lineNumber = 0;
            this.FlashMin = 0xffff;
            this.FlashMax = 0;
            offset = 0;
            // Only the first 0x20000 bytes are reset to 0xFF; the rest of the 0x80000 buffer keeps
            // its earlier contents.
            for (i = 0; i < 0x20000; i++)
            {
                this.Flash[i] = 0xff;
            }
            while (true)
            {
                checksum = 0;
                index = 0;
                str = reader.ReadLine();
                if (str == null)
                {
                    reader.Close();
                    return true;
                }
                chArray = str.ToCharArray();
                // 0x3a is ':', the record start mark.
                if (chArray[index++] != 0x3a)
                {
                    reader.Close();
                    return false;
                }
                byteCount = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + byteCount);
                addressHigh = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + addressHigh);
                addressLow = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + addressLow);
                recordType = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(checksum + recordType);
                address = (addressHigh << 8) + addressLow;
                switch (recordType)
                {
                    case 0:
                        if (this.FlashMin > (offset + address))
                        {
                            this.FlashMin = offset + address;
                        }
                        for (i = 0; i < byteCount; i++)
                        {
                            this.Flash[(offset + address) + i] = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                            checksum = (byte)(checksum + this.Flash[(offset + address) + i]);
                            if (this.FlashMax < ((offset + address) + i))
                            {
                                this.FlashMax = (offset + address) + i;
                            }
                        }
                        break;

                    case 1:
                        reader.Close();
                        return true;

                    case 2:
                        addressHigh = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressHigh);
                        addressLow = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressLow);
                        offset = (addressHigh << 8) + addressLow;
                        offset = offset << 4;
                        break;

                    case 4:
                        addressHigh = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressHigh);
                        addressLow = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                        checksum = (byte)(checksum + addressLow);
                        offset = (addressHigh << 8) + addressLow;
                        offset = offset << 0x10;
                        break;
                }
                fileChecksum = (byte)((this.ASCIItoHEX(chArray[index++]) * 0x10) + this.ASCIItoHEX(chArray[index++]));
                checksum = (byte)(0x100 - checksum);
                if (fileChecksum != checksum)
                {
                    // lineNumber counts from zero and rises only after a record passes, so an
                    // error in the first record is reported as 0.
                    SetStatusText("Error in Flash Hex File " + lineNumber.ToString());
                    reader.Close();
                    return false;
                }
                lineNumber++;
            }
        }

        /// <summary>
        /// A second entry point; it runs the form without the visual-style settings that
        /// Program.Main applies.
        /// </summary>
        [STAThread]
        private static void Main()
        {
            Application.Run(new frmMain());
        }

        /// <summary>
        /// Sends one EEPROM byte as address high, address low, data, and an 8-bit sum of those
        /// three; address 0x0123 with data 0xAB gives 01 23 AB CF. Addresses not marked in
        /// EEpromUse are skipped, and the skip stops at 0xFFE. Once BytePtr passes EEpromMax it
        /// sends FF FF, reports success, writes OK.dat, starts the delayed exit and resets BytePtr
        /// and the progress bar.
        /// </summary>
        private void SendEEpromByte()
        {
            byte checksum = 0;
            if (this.BytePtr <= this.EEpromMax)
            {
                // BytePtr is a field, so the skipped distance is kept and the caller's increment
                // continues from the address actually sent.
                while (!this.EEpromUse[this.BytePtr] && (this.BytePtr < 0xffe))
                {
                    this.BytePtr++;
                }
                this.CommWriteByte((byte)((this.BytePtr >> 8) & 0xff));
                this.CommWriteByte((byte)(this.BytePtr & 0xff));
                this.CommWriteByte(this.EEprom[this.BytePtr]);
                checksum = (byte)((this.BytePtr >> 8) & 0xff);
                checksum = (byte)(checksum + (this.BytePtr & 0xff));
                checksum = (byte)(checksum + this.EEprom[this.BytePtr]);
                this.CommWriteByte(checksum);
                if (this.EEpromSizeInt > 0)
                {
                    this.SetProgressBar(this.EEpromMax, this.BytePtr);
                }
            }
            else
            {
                // Two 0xFF bytes mark the end of the EEPROM data.
                this.CommWriteByte(0xff);
                this.CommWriteByte(0xff);
                if (this.Retry == 0)
                {
                    SetStatusText("Successfully updated firmware.");
                    this.CreateOK();
                    this.DoThings("load");
                }
                else
                {
                    SetStatusText("Successfully updated firmware.");
                    this.CreateOK();
                    this.DoThings("load");
                }
                this.SetProgressBar(1, 0);
                this.BytePtr = 0;
            }
        }

        /// <summary>
        /// Sends flash page PagePtr as page-number high and low bytes, then PageSizeInt image
        /// bytes, then their 8-bit sum. With PageSizeInt 0x80 and FlashMax 0x3FFF, pages 0 to 127
        /// are sent. The call for page 128 (start 0x4000) sends FF FF instead, reports success,
        /// writes OK.dat and starts the delayed exit. A page that starts exactly at FlashMax is
        /// still sent, because the test is strictly greater.
        /// </summary>
        private void SendFlashPage()
        {
            int index = 0;
            byte checksum = 0;
            if ((this.PagePtr * this.PageSizeInt) > this.FlashMax)
            {
                this.CommWriteByte(0xff);
                this.CommWriteByte(0xff);
                if (this.Retry == 0)
                {
                    SetStatusText("Successfully updated firmware.");
                    this.CreateOK();
                    this.DoThings("load");
                }
                else
                {
                    SetStatusText("Successfully updated firmware.");
                    this.CreateOK();
                    this.DoThings("load");
                }
                this.SetProgressBar(1, 0);
                this.PagePtr = 0;
            }
            else
            {
                this.CommWriteByte((byte)((this.PagePtr >> 8) & 0xff));
                this.CommWriteByte((byte)(this.PagePtr & 0xff));
                checksum = 0;
                this.Comm1.Write(this.Flash, this.PagePtr * this.PageSizeInt, this.PageSizeInt);
                // The checksum covers only the page data, not the two page-number bytes.
                while (index < this.PageSizeInt)
                {
                    checksum = (byte)(checksum + this.Flash[(this.PagePtr * this.PageSizeInt) + index]);
                    index++;
                }
                this.CommWriteByte(checksum);
                if (this.PageSizeInt > 0)
                {
                    // The bar runs from 0 to FlashMax / PageSizeInt. PagePtr stays within that
                    // here, because this branch requires PagePtr * PageSizeInt <= FlashMax.
                    this.SetProgressBar(this.FlashMax / this.PageSizeInt, this.PagePtr);
                }
            }
        }

        /// <summary>
        /// Answers the device's '%' request with two zero bytes.
        /// </summary>
        private void SendLockBit()
        {
            byte value = 0;
            this.CommWriteByte(value);
            this.CommWriteByte(value);
        }

        /// <summary>
        /// Sets a label's text from any thread. Off the UI thread it passes itself to Invoke, which
        /// waits until the form's thread has run it.
        /// </summary>
        private void SetLabelText(string Message, Label label)
        {
            if (label.InvokeRequired)
            {
                SetLabelTextCallback method = new SetLabelTextCallback(this.SetLabelText);
                base.Invoke(method, new object[] { Message, label });
            }
            else
            {
                label.Text = Message;
            }
        }

        

        /// <summary>
        /// Marshals to the UI thread like SetLabelText before touching the progress bar;
        /// SetProgressBar(1, 0) empties it.
        /// </summary>
        private void SetProgressBar(int max, int val)
        {
            if (this.ProgressBar.InvokeRequired)
            {
                SetProgressBarCallback method = new SetProgressBarCallback(this.SetProgressBar);
                base.Invoke(method, new object[] { max, val });
            }
            else
            {
                // Maximum is assigned before Value because ProgressBar throws
                // ArgumentOutOfRangeException when Value is outside Minimum..Maximum.
                this.ProgressBar.Maximum = max;
                this.ProgressBar.Value = val;
            }
        }

        /// <summary>
        /// Same marshalling for the status label; the serial handler and FillFlash, when called
        /// from it, reach this from the port's event thread.
        /// </summary>
        private void SetStatusText(string Message)
        {
            if (this.Status.InvokeRequired)
            {
                SetStatusTextCallback method = new SetStatusTextCallback(this.SetStatusText);
                base.Invoke(method, new object[] { Message });
            }
            else
            {
                this.Status.Text = Message;
            }
        }

        /// <summary>
        /// Runs a named UI action on the form's thread. "hide" and "show" toggle the Cancel button,
        /// and "load" enables tmrPause, whose tick 1000 ms later exits the application. Any other
        /// string does nothing.
        /// </summary>
        private void DoThings(string What)
        {
            if (this.Status.InvokeRequired)
            {
                DoStuff method = new DoStuff(this.DoThings);
                base.Invoke(method, new object[] { What });
            }
            else
            {
                // what: (hide, show, load)
                switch (What)
                {
                case "hide":
                        this.cmdCancel.Visible = false;
                        break;
                case "show":
                        this.cmdCancel.Visible = true;
                        break;
                case "load":
                        tmrPause.Enabled = true;
                        break;
                        }
            }
        }
        #region Delegates

        /// <summary>
        /// Delegate types that match the helper signatures, so each helper can pass itself to
        /// Invoke.
        /// </summary>
        private delegate void DoStuff(string What);
        
        private delegate void SetLabelTextCallback(string Message, Label label);

        private delegate void SetMessageListCallback(string Message);

        private delegate void SetProgressBarCallback(int max, int val);

        private delegate void SetStatusTextCallback(string Message);

        #endregion
        #region Events

        private void CommSpeed_SelectedIndexChanged(object sender, EventArgs e)
        {
            
        }

        private void PortSelect_SelectedIndexChanged(object sender, EventArgs e)
        {
            
        }

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        /// <summary>
        /// Drives the update from the device's single-byte commands and handles every byte waiting
        /// on the port. Each byte passes through all the checks in turn. 'U' is answered with 0x55,
        /// '&gt;' answers '&lt;' and loads the flash image, ')' switches to EEPROM, '!' sends the
        /// next unit and '@' resends the previous one for the current MemType, '%' sends two zero
        /// bytes, and the switch below records sizes. It runs on the port's event thread, or on
        /// PollComm's thread under Mono.
        /// </summary>
        private void Comm1_DataReceived(object sender, System.IO.Ports.SerialDataReceivedEventArgs e)
        {
            char ch;
            while (Comm1.BytesToRead > 0)
            {
                ch = (char)Comm1.ReadByte();
            
                // IDENTIFIER RECEIVED.
                if (ch == 'U')
                {
                    CommWriteByte(0x55);
                }
                if (ch == '>')
                {
                    // '<' acknowledges the flash handshake. FillFlash then reloads the image, so
                    // the '!' requests that follow send the file's current contents.
                    CommWriteChar('<');
                    MemType = 'F';
                    Retry = 0;
                    if (FillFlash())// Load the hex file.
                    {
                        PagePtr = 0;
                        Retry = 0;
                        SetStatusText("Updating Roaster...");
                        DoThings("hide");
                    }
                    else
                    {
                        SetStatusText("Error updating Roaster");
                        MemType = 'E';
                        // On a load failure, two 0xFF bytes tell the device there is nothing to
                        // send, and ReadChar waits for one more character from it before the
                        // delayed exit starts.
                        CommWriteByte(0xFF);
                        CommWriteByte(0xFF);
                        Comm1.ReadChar();
                        DoThings("load");
                    }
                }
                if ((ch == '!') && (MemType == 'F'))
                {
                    SendFlashPage();
                    // PagePtr moves forward after the send, so the next '!' gets the following
                    // page.
                    PagePtr += 1;
                }
                if ((ch == '@') && (MemType == 'F'))
                {
                    // '@' means the last page failed: step back one page, count the retry, resend
                    // that page and move forward again.
                    PagePtr -= 1;
                    Retry += 1;
                    SendFlashPage();
                    PagePtr += 1;
                }
                if (ch == ')')
                {
                    MemType = 'E';
                    Retry = 0;
                    // If FillEEprom cannot read EEpromFileNameHex, MemType goes back to 'F' and FF
                    // FF tells the device there is no EEPROM data.
                    if (FillEEprom())
                    {
                        BytePtr = 0;
                        Retry = 0;
                        SetStatusText("Programming eeprom.... please wait");
                    }
                    else
                    {
                        SetStatusText("No eeprom File... Open file first!");
                        MemType = 'F';
                        CommWriteByte(0xFF);
                        CommWriteByte(0xFF);
                        Comm1.ReadChar();
                    }
                }
                if ((ch == '!') && (MemType == 'E'))
                {
                    SendEEpromByte();
                    BytePtr += 1;
                }
                if ((ch == '@') && (MemType == 'E'))
                {
                    BytePtr -= 1;
                    Retry += 1;
                    SendEEpromByte();
                    BytePtr += 1;
                }
                if (ch == '%')
                {
                    SendLockBit();
                }
                // Retry reaches 4 on the fourth '@' since the last handshake. For each byte still
                // waiting, two 0xFF bytes are sent and one character is read, which empties the
                // input before the delayed exit.
                if (Retry > 3)
                {
                    SetStatusText("Error occured, Loading...");
                    while (Comm1.BytesToRead > 0)
                    {
                        CommWriteByte(0xFF);
                        CommWriteByte(0xFF);
                        Comm1.ReadChar();
                    }
                    DoThings("load");
                }

                // Size codes: 'Q', 'R', 'S', 'T' and 'V' give pages of 32 to 512 bytes, 'a' to 'f'
                // give boot sizes, 'g' to 'r' give flash sizes, and '.' to '4' give EEPROM sizes.
                // 'U' has no case here because it is answered above. Bytes above 0x7F arrive as
                // chars 0x80 and up, and those cases, like 's' onward, change nothing.
                switch (ch)
                {
                    case 'Q':
                        PageSizeInt = 0x20;
                        break;

                    case 'R':
                        PageSizeInt = 0x40;
                        break;

                    case 'S':
                        PageSizeInt = 0x80;
                        break;

                    case 'T':
                        PageSizeInt = 0x100;
                        break;

                    case 'V':
                        PageSizeInt = 0x200;
                        break;

                    case 'a':
                        BootSizeInt = 0x80;
                        break;

                    case 'b':
                        BootSizeInt = 0x100;
                        break;

                    case 'c':
                        BootSizeInt = 0x200;
                        break;

                    case 'd':
                        BootSizeInt = 0x400;
                        break;

                    case 'e':
                        BootSizeInt = 0x800;
                        break;

                    case 'f':
                        BootSizeInt = 0x1000;
                        break;

                    case 'g':
                        FlashSizeInt = 0x400;
                        break;

                    case 'h':
                        FlashSizeInt = 0x800;
                        break;

                    case 'i':
                        FlashSizeInt = 0x1000;
                        break;

                    // case 'j' and 'k' not used

                    case 'l':
                        FlashSizeInt = 0x2000;
                        break;

                    case 'm':
                        FlashSizeInt = 0x4000;
                        break;

                    case 'n':
                        FlashSizeInt = 0x8000;
                        break;

                    case 'o':
                        FlashSizeInt = 0x10000;
                        break;

                    case 'p':
                        FlashSizeInt = 0x20000;
                        break;

                    case 'q':
                        FlashSizeInt = 0x40000;
                        break;

                    case 'r':
                        FlashSizeInt = 0xa000;
                        break;

                    case 's':
                        break;

                    case 't':
                        break;

                    case 'u':
                        break;

                    case 'v':
                        break;

                    case 'w':
                        break;

                    case 'x':
                        break;

                    case 'y':
                        break;

                    case 'z':
                        break;

                    case '{':
                        break;

                    case '|':
                        break;

                    case '}':
                        break;

                    case '~':
                        break;

                    case '\x007f':
                        break;

                    case '\x0080':
                        break;

                    case '\x0081':
                        break;

                    case '\x0082':
                        break;

                    case '\x0083':
                        break;

                    case '\x0084':
                        break;

                    case '\x0085':
                        break;

                    case '\x0086':
                        break;

                    case '\x0087':
                        break;

                    case '\x0088':
                        break;

                    case '\x0089':
                        break;

                    // '.', '/', '0' and '1' all mean 0x200 bytes of EEPROM.
                    case '.':
                        EEpromSizeInt = 0x200;
                        break;

                    case '/':
                        EEpromSizeInt = 0x200;
                        break;

                    case '0':
                        EEpromSizeInt = 0x200;
                        break;

                    case '1':
                        EEpromSizeInt = 0x200;
                        break;

                    case '2':
                        EEpromSizeInt = 0x400;
                        break;

                    case '3':
                        EEpromSizeInt = 0x800;
                        break;

                    case '4':
                        EEpromSizeInt = 0x1000;
                        break;
                }
            }
        }
        /// <summary>
        /// Expects the port name as the first argument and the flash hex path as the rest. It exits
        /// at once if the port argument is missing or does not start with "COM" (case-sensitive).
        /// The arguments after the port are joined with single spaces, so an unquoted path split by
        /// the shell is rebuilt: COM3 C:\fw\my file.hex gives C:\fw\my file.hex.
        /// </summary>
        private void frmMain_Load(object sender, EventArgs e)
        {
            AppPath = Application.StartupPath + @"\";
            string[] args = Environment.GetCommandLineArgs();
            if (args.Length < 2)
            {
                Application.Exit();
                // Application.Exit returns to this method, so return is what stops the rest of
                // Load from running.
                return;
            }
            if (!args[1].StartsWith("COM"))
            {
                Application.Exit();
                return;
            }

            StringBuilder sb = new StringBuilder();
            for (int i = 2; i < args.Length; i++)
            {
                sb.Append(args[i] + " ");
            }
            string _args = sb.ToString();
            // Drops the space after the last part. With no path argument the string stays empty,
            // FillFlash fails to open it and the error path runs.
            if (_args.Length > 0) _args = _args.Substring(0, _args.Length - 1);

            // Shows and paints the form before the blocking file parse and port open.
            this.Show();
            Application.DoEvents();
            Commval = args[1];
            FlashFileNameHex = _args;
            // The buffers must exist before FillFlash, which writes into Flash; FillEEprom later
            // uses the EEPROM pair.
            Flash = new byte[0x80000];
            EEprom = new byte[0x20000];
            EEpromUse = new bool[0x20000];
            SetStatusText("Waiting for Roaster...");
            // On failure the delayed exit starts, but the port is still opened below.
            if (!FillFlash())
            {
                SetStatusText("Error loading Firmware");
                DoThings("load");
            }
            if (!CommSetup()) DoThings("load");
        }

        /// <summary>
        /// Wired to the Cancel button in InitializeComponent; DoThings("hide") hides the button
        /// once flash sending starts.
        /// </summary>
        private void cmdCancel_Click_1(object sender, EventArgs e)
        {
            Application.Exit();
        }

        /// <summary>
        /// Fires 1000 ms after DoThings("load") enables the timer and ends the application.
        /// </summary>
        private void tmrPause_Tick(object sender, EventArgs e)
        {
            Application.Exit();
        }

        #endregion
        #region File i/o

        /// <summary>
        /// Creates, or truncates to empty, OK.dat in the application directory after a successful
        /// transfer. Dispose closes the stream File.Create returns, so the file is not left open.
        /// </summary>
        private void CreateOK()
        {
            File.Create(AppPath + "OK.dat").Dispose();
        }
        #endregion
    }
}
