using System;
using System.IO.Ports;
using System.Diagnostics;
using Microsoft.VisualBasic;

namespace VB2010_MEWNET_Protocol{
    /// <summary>
    /// Every transfer is one command line sent and one reply line read on a single shared port.
    /// Calls must not overlap, because each one first discards whatever is waiting in the receive
    /// buffer.
    /// </summary>
    public class mewnet {

        /// <summary>
        /// The four counters only ever increase; nothing in this class resets them after
        /// construction. Each failure is counted once, in the method that talks to the port, and
        /// the public wrappers only prefix their name to the message.
        /// </summary>
        public int ExceptionCount_Tmout;
        public int ExceptionCount_Bcc;
        public int ExceptionCount_Res;
        public int ExceptionCount_Misc;
        SerialPort _serialPort;
        /// <summary>
        /// The value passed as siz. Lng means two consecutive words, low word first. Every other
        /// size is sent as a single word. Byt only changes the result in rio_in and mio_in, which
        /// pick one byte out of the word read.
        /// </summary>
        public enum Size : int {
            Byt = 1,
            Int = 2,
            Wrd = 4,
            Lng = 8
        }

        public mewnet() {
            ExceptionCount_Tmout = 0;
            ExceptionCount_Bcc = 0;
            ExceptionCount_Res = 0;
            ExceptionCount_Misc = 0;
        }
        /// <summary>
        /// Portnum 3 opens "COM3". Replies are read with a 2000 ms limit: ReadTo enforces it per
        /// call, and _serialRead measures it over the whole reply.
        /// </summary>
        public void Serial_Open(int Portnum) {
            try {
                System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance);
                _serialPort = new SerialPort {
                        PortName = "COM" + Portnum,
                        BaudRate = 38400,
                        DataBits = 8,
                        Parity = Parity.None,
                        Handshake = Handshake.None,
                        StopBits = StopBits.One,
                        ReadTimeout = 2000, //2000msec=2秒
                        Encoding = System.Text.Encoding.GetEncoding("Shift_JIS"),
                        ReceivedBytesThreshold = 1
                };
                _serialPort.Open();
            }catch(Exception e){
                ExceptionCount_Misc++;
                // Any failure to open, such as a missing or busy port, is counted as Misc and
                // rethrown as a plain Exception.
                throw new Exception("Serial_Open Exception \r\n" + e.Message);
            }
        }
        /// <summary>
        /// If Serial_Open has not succeeded, _serialPort is null, and the resulting exception is
        /// counted as Misc and rethrown.
        /// </summary>
        public void Serial_Close() {
            try {
                _serialPort.Close();
            }catch (Exception e){
                ExceptionCount_Misc++;
                throw new Exception("Serial_Close Exception \r\n" + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKの内部レジスタに書き込む
        /// </summary>
        /// <param name="dat"></param>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        public void mbk_dt_out(int dat, int adr, int siz) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                _mbk_write(dat, adr, siz);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKの内部レジスタを読み込む
        /// </summary>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        /// <returns></returns>
        public int mbk_dt_in(int adr, int siz) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                return _mbk_read(adr, siz);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKの「内部レジスタ」にテキスト文字を書くきこむ
        /// ASCⅡコードを、LLモジュールにてバイナリコードに保存し、MBKにて文字列表示する
        ///  </summary>
        /// <param name="str"></param>
        /// <param name="adr"></param>
        public void mbk_write_str(string str, int adr) {
            int stridx, i;
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            stridx = 0;
            try {
                for (i = 0; i <= (str.Length / 2 - 1); i++) {
                    _mbk_write(Strings.Asc(str[stridx]) + (Strings.Asc(str[stridx + 1]) << 8), adr + i, (int) Size.Wrd);
                    stridx += 2;
                }
                // After the loop, i equals str.Length / 2, so the last word goes right after the
                // pairs.
                if (str.Length % 2 == 1) _mbk_write(Strings.Asc(str[stridx]), adr + i, (int) Size.Wrd);
                else {
                    _mbk_write(0, adr + i, (int) Size.Wrd);
                }

            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }
        /// <summary>
        /// mewnet通信でMBKの「内部レジ」から文字を読み込む
        /// LLからMBKに送られてきたASCⅡコードを読み出し文字列表示する
        /// </summary>
        /// <param name="adr"></param>
        /// <returns></returns>
        public string mbk_read_str(int adr) {
            string func_res;
            int tmp;
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            func_res = "";
            int read_word;
            try {
                for (var i = 0; i <= 120; i++) {
                    read_word = _mbk_read(adr + i, (int) Size.Wrd);

                    tmp = (read_word & 0x00FF);
                    if (tmp == 0) break;
                    func_res += Strings.Chr(tmp);

                    tmp = (read_word >> 8 & 0x00FF);
                    if (tmp == 0) break;
                    func_res += Strings.Chr(tmp);
                }
                return func_res;
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// dat must hold at least cnt values. With Size.Lng each value takes two words, so the
        /// range ends at topadr + cnt * 2 - 1. For example, topadr 100 and cnt 3 cover words 100 to
        /// 105. Each word goes out low byte first as two hex digits.
        /// </summary>
        public void mbk_bulkwrite(int topadr, int cnt, int siz, ref int[] dat) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            int i, j;
            var ans_err = "";

            try {
                string _snd;
                if (siz == (int) Size.Lng) {
                    _snd = $"%01#WDD{topadr:D5}{topadr + cnt * 2 - 1:D5}";
                    for (i = 0; i < cnt; i++) {
                        _snd += $"{dat[i] & 0xFF:X2}{dat[i] >> 8 & 0xFF:X2}{dat[i] >> 16 & 0xFF:X2}{dat[i] >> 24 & 0xFF:X2}";
                    }
                }
                else {
                    _snd = $"%01#WDD{topadr:D5}{topadr + cnt - 1:D5}";
                    for (j = 0; j < cnt; j++) {
                        _snd += $"{dat[j] & 0xFF:X2}{dat[j] >> 8 & 0xFF:X2}";
                    }
                }

                // BCCSの付加
                _snd = this._add_bcc(_snd);                
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                
                // PC->MB
                this._serialPort.Write(_snd + "\r");

                // MB->PC
                var _resp = this._serialPort.ReadTo("\r");


                // エラー発生時
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    ans_err = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(ans_err, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + "\r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException(funcName + "\r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception(funcName + "\r\n" + e.Message);
            }
        }
        /// <summary>
        /// res must have room for cnt values. For Size.Lng, cnt is doubled into a word count before
        /// the command is built. The Lng loop then uses cnt / 2 to get back the value count. For
        /// example, cnt 3 reads words topadr to topadr + 5, and i takes the values 6, 14 and 22.
        /// </summary>
        public void mbk_bulkread(int topadr, int cnt, int siz, ref int[] res) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            var ans_err = "";
            try {
                if (siz == (int) Size.Lng) cnt *= 2;

                var _snd = $"%01#RDD{topadr:D5}{topadr + cnt - 1:D5}";

                // BCCSの付加
                _snd = this._add_bcc(_snd);
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                
                this._serialPort.Write(_snd + "\r");
                // Data starts at index 6. Each word is four hex digits, low byte first, so the two
                // byte pairs are swapped before parsing. For example, "3412" becomes 0x1234.
                var _resp = _serialRead();

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    ans_err = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(ans_err, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

                int k = 0;
                if (siz == (int) Size.Lng) {
                    for (var i = 6; i <= (cnt / 2 * 8 + 5); i += 8) {
                        ans_err = "";
                        // A Lng value is eight hex digits. They are reordered 6-7, 4-5, 2-3, 0-1
                        // from i, so "78563412" becomes 0x12345678.
                        ans_err += _resp.Substring(i + 6, 2);
                        ans_err += _resp.Substring(i + 4, 2);
                        ans_err += _resp.Substring(i + 2, 2);
                        ans_err += _resp.Substring(i, 2);
                        res[k] = System.Convert.ToInt32(ans_err, 16);
                        k++;
                    }
                }
                else {
                    for (var j = 6; j <= (cnt * 4 + 5); j += 4) {
                        ans_err = "";
                        ans_err += _resp.Substring(j + 2, 2);
                        ans_err += _resp.Substring(j, 2);
                        // ToInt16 sign-extends, so with Size.Int "FFFF" gives -1. Other sizes give
                        // 65535.
                        if (siz == (int) Size.Int) res[k] = System.Convert.ToInt16(ans_err, 16);
                        else {
                            res[k] = System.Convert.ToInt32(ans_err, 16);
                        }

                        k++;
                    }
                }
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + "\r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException(funcName + "\r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception(funcName + "\r\n" + e.Message);
            }
        }

        /// <summary>
        /// MBKのIOリレーをONする
        /// </summary>
        /// <param name="prt"></param>
        public void mbk_io_on(int prt) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                _mbk_io_onoff(prt, 1);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// MBKのIOリレーをOFFする
        /// </summary>
        /// <param name="prt"></param>
        public void mbk_io_off(int prt) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                _mbk_io_onoff(prt, 0);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// MBKのIOモニタビットを読み込む
        /// </summary>
        /// <param name="prt"></param>
        /// <returns></returns>
        public int mbk_io_sw(int prt) {
            string funcName = System.Reflection.MethodBase.GetCurrentMethod().Name + " ";

            try {
                var reg = "";
                // Math.Round uses round-half-to-even on .5 results. For whole multiples of 100 the
                // division is exact anyway.
                int base_adr = (int)Math.Round((prt - 70000) / 100d);
                var bit_pos = prt % 100;
                var _snd = string.Format("%01#RCCR{0:D4}{1:D4}", base_adr, base_adr);

                // BCCSの付加
                _snd = this._add_bcc(_snd);
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = this._serialPort.ReadTo("\r");

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    reg = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(reg, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

                // The register word comes low byte first, so the two byte pairs are swapped before
                // the bit is taken.
                reg = _resp.Substring(8, 2);
                reg += _resp.Substring(6, 2);

                return Convert.ToInt16(reg, 16) >> (bit_pos & 0xF) & 1;
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + "ApplicationException \r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException(funcName + "TimeoutException \r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception(funcName + "Exception \r\n" + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKの「IOレジスタ」に書き込む
        /// ビットを書くかBYTEで書くかが違うけど、書く時のフォーマットは一緒だからほとんど同じロジックになってる
        /// </summary>
        /// <param name="dat"></param>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        public void mbk_io_out(int dat, int adr, int siz) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                adr = (int)Math.Round((adr - 70000) / 100.0d + 7900);
                _mbk_write(dat, adr, siz);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            } catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            } catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }
        
        
        
        /// <summary>
        /// MBKの「IOレジスタ」から読み込む
        /// ビットを読むかBYTEで読むかが違うけど、書く時のフォーマットは一緒だからほとんど同じロジックになってる
        /// </summary>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        /// <returns></returns>
        public int mbk_io_in(int adr, int siz) {
            string funcName = System.Reflection.MethodBase.GetCurrentMethod().Name + " ";

            try {
                adr = (int)Math.Round((adr - 70000) / 100.0d + 7900);
                return _mbk_read(adr, siz);                
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            } catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            } catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }


        
        /// <summary>
        /// mewnet通信で指定した内部レジスタに書くロジックのみに特化（シリアルポートへの送受信処理のみ）
        /// </summary>
        /// <param name="dat"></param>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        void _mbk_write(int dat, int adr, int siz) {
            try {
                var ans_err = "";
                
                var _snd = "";
                if (siz != (int) Size.Lng) {
                    _snd = $"%01#WDD{adr:D5}{adr:D5}{dat & 0xFF:X2}{dat >> 8 & 0xFF:X2}";
                }
                else {
                    _snd = $"%01#WDD{adr:D5}{adr + 1:D5}{dat & 0xFF:X2}{dat >> 8 & 0xFF:X2}{dat >> 16 & 0xFF:X2}{dat >> 24 & 0xFF:X2}";
                }

                // BCCSの付加
                _snd = this._add_bcc(_snd);
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");

                var _resp = this._serialPort.ReadTo("\r");

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    ans_err = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(ans_err, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }
            } catch (ApplicationException e) {
                throw new ApplicationException("ApplicationException \r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException("TimeoutException \r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception("Exception \r\n" + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信で指定した内部レジスタを読むロジック（シリアルポートへの送信処理）
        /// </summary>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        /// <returns></returns>
        int _mbk_read(int adr, int siz) {
            try {
                var ans_err = "";

                string _snd;
                if (siz != (int) Size.Lng) _snd = $"%01#RDD{adr:D5}{adr:D5}";
                else {
                    _snd = $"%01#RDD{adr:D5}{adr + 1:D5}";
                }
                // BCCSの付加
                _snd = this._add_bcc(_snd);
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = this._serialRead();

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    ans_err = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(ans_err, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

                ans_err = "";

                if (siz == (int) Size.Lng) {
                    ans_err += _resp.Substring(12, 2);
                    ans_err += _resp.Substring(10, 2);
                }

                ans_err += _resp.Substring(8, 2);
                ans_err += _resp.Substring(6, 2);

                // With Size.Int the word is sign-extended, so "FFFF" returns -1. Byt and Wrd
                // return it as 0 to 65535.
                if (siz == (int) Size.Int) return System.Convert.ToInt16(ans_err, 16);

                return System.Convert.ToInt32(ans_err, 16);
            }catch (ApplicationException e) {
                throw new ApplicationException("ApplicationException \r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException("TimeoutException \r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception("Exception \r\n" + e.Message);
            }
        }


        /// <summary>
        /// mewnet通信でMBKのIOリレーのONOFF状態を書き込む
        /// </summary>
        /// <param name="prt"></param>
        /// <param name="stat"></param>
        void _mbk_io_onoff(int prt, int stat) {
            try {                
                var reg = "";             
                var base_adr = (int)Math.Round((prt - 70000) / 100.0d);
                var bit_pos = prt % 100;          
                var _snd = string.Format("%01#WCSR{0:D3}{1:X1}{2:D1}", base_adr, bit_pos, stat);

                // BCCSの付加
                _snd = this._add_bcc(_snd);

                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = this._serialPort.ReadTo("\r");

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    reg = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(reg, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }
            }catch (ApplicationException e) {
                throw new ApplicationException("ApplicationException \r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException("TimeoutException  \r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception("Exception \r\n" + e.Message);
            }
        }

        /// <summary>
        /// MBKの内部リレーを読む
        /// </summary>
        public int rio_sw(int prt) {
            string funcName = System.Reflection.MethodBase.GetCurrentMethod().Name + " ";

            try {
                var reg = "";
                var base_adr = prt / 16 + 100;
                var bit_pos = prt % 16;
                var _snd = string.Format("%01#RCCR{0:D4}{1:D4}", base_adr, base_adr);

                // BCCSの付加
                _snd = _add_bcc(_snd);
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = this._serialPort.ReadTo("\r");

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    reg = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(reg, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

                reg = _resp.Substring(8, 2);
                reg += _resp.Substring(6, 2);

                return Convert.ToInt16(reg, 16) >> (bit_pos & 0xF) & 1;
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException(funcName + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKのコイルモニタレジスタを読み込む
        /// </summary>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        /// <returns></returns>
        public int rio_in(int adr, int siz) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                int bt_ptr = adr % 2;
                if (siz != (int) Size.Byt && bt_ptr != 0) throw new ApplicationException("ApplicationException\r\n-3");
                adr = adr / 2 + 100;
                var dat = this._rmio_read(adr, siz);
                if (siz == (int) Size.Byt) {
                    if (bt_ptr == 0) return dat & 255;
                    return dat >> 8 & 255;
                }
                return dat;
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            } catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            } catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// MBKの内部リレーをONさせる
        /// </summary>        
        public void rio_on(int prt) {
            string funcName = System.Reflection.MethodBase.GetCurrentMethod().Name + " ";

            try {
                _io_onoff(prt, 1, 100);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }            
        }

        /// <summary>
        /// MBKの内部リレーをOFFさせる
        /// </summary>        
        public void rio_off(int prt) {
            string funcName = System.Reflection.MethodBase.GetCurrentMethod().Name + " ";

            try {
                _io_onoff(prt, 0, 100);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }


        /// <summary>
        /// MBKの外部リレー（MIO）のONOFF状態を読む
        /// </summary>
        public int mio_sw(int prt) {
            string funcName = System.Reflection.MethodBase.GetCurrentMethod().Name + " ";

            try {
                int base_adr, bit_pos;
                prt = prt * -1 - 1;
                var reg = "";
                base_adr = prt / 16 + 200;
                bit_pos = prt % 16;
                var _snd = string.Format("%01#RCCR{0:D4}{1:D4}", base_adr, base_adr);

                // BCCSの付加
                _snd = this._add_bcc(_snd);

                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = this._serialPort.ReadTo("\r");

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    reg = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(reg, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

                reg = _resp.Substring(8, 2);
                reg += _resp.Substring(6, 2);

                return Convert.ToInt16(reg, 16) >> (bit_pos & 0xF) & 1;
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKのコイルモニタレジスタを読み込む
        /// </summary>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        /// <returns></returns>
        public int mio_in(int adr, int siz) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");
            try {
                // Converts the negative number to a 0-origin byte index, the same way as in
                // mio_sw. For example, -1 becomes byte 0 of register 200.
                adr = (adr * -1) - 1;
                int bt_ptr = adr % 2;
                if (siz != (int) Size.Byt && bt_ptr != 0) throw new ApplicationException("ApplicationException\r\n-3");
                adr = adr / 2 + 200;
                var dat = this._rmio_read(adr, siz);
                if (siz == (int) Size.Byt) {
                    if (bt_ptr == 0) return dat & 255;
                    return dat >> 8 & 255;
                }
                return dat;
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }

        /// <summary>
        /// MBKの外部リレー（MIO）をONさせる
        /// </summary>
        public void mio_on(int prt) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                // Same negative-to-0-origin conversion as in mio_sw.
                prt = prt * -1 - 1;
                _io_onoff(prt, 1, 200);
            } catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            } catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            } catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
            
        }

        /// <summary>
        /// MBKの外部リレー（MIO）をOFFさせる
        /// 読むときはmewnetコマンドの仕様上、0オリジン開始なので-1している
        /// </summary>
        public void mio_off(int prt) {
            var methodBase = System.Reflection.MethodBase.GetCurrentMethod();
            string funcName = (methodBase == null) ? "" : (methodBase.Name + " ");

            try {
                prt = prt * -1 - 1;
                _io_onoff(prt, 0, 200);
            }catch (ApplicationException e) {
                throw new ApplicationException(funcName + e.Message);
            }catch (TimeoutException e) {
                throw new TimeoutException(funcName + e.Message);
            }catch (Exception e) {
                throw new Exception(funcName + e.Message);
            }
        }


        /// <summary>
        /// mewnet通信でMBKのコイルモニタレジスタを読み込むロジック（シリアルポートへの送信処理）
        /// </summary>
        /// <param name="adr"></param>
        /// <param name="siz"></param>
        /// <returns></returns>
        int _rmio_read(int adr, int siz) {
            try {
                var ans_err = "";

                string _snd;
                if (siz != (int) Size.Lng) _snd = string.Format("%01#RCCR{0:D4}{1:D4}", adr, adr);
                else {
                    _snd = string.Format("%01#RCCR{0:D4}{1:D4}", adr, adr + 1);
                }

                // BCCSの付加
                _snd = this._add_bcc(_snd);
                
                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = _serialRead();
                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    ans_err = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(ans_err, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }

                ans_err = "";
                if (siz == (int) Size.Lng) {
                    ans_err += _resp.Substring(12, 2);
                    ans_err += _resp.Substring(10, 2);
                }

                ans_err += _resp.Substring(8, 2);
                ans_err += _resp.Substring(6, 2);

                if (siz == (int) Size.Int) return System.Convert.ToInt16(ans_err, 16);

                return System.Convert.ToInt32(ans_err, 16);
            }catch (ApplicationException e) {
                throw new ApplicationException("ApplicationException \r\n" + e.Message);
            }catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException("TimeoutException \r\n" + e.Message);
            }catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception("Exception \r\n" + e.Message);
            }
        }

        /// <summary>
        /// mewnet通信でMBKのコイル（内部リレー/MIO）のONOFF状態を書き込む
        /// </summary>
        /// <param name="prt"></param>
        /// <param name="stat"></param>
        void _io_onoff(int prt, int stat, int ofset) {
            try {
                int base_adr;
                var reg = "";
                base_adr = prt / 16 + ofset;
                var bit_pos = prt % 16;            
                var _snd = string.Format("%01#WCSR{0:D3}{1:X1}{2:D1}", base_adr, bit_pos, stat);

                // BCCSの付加
                _snd = _add_bcc(_snd);

                // 受信バッファのフラッシュ
                this._serialPort.DiscardInBuffer();
                this._serialPort.Write(_snd + "\r");
                var _resp = this._serialPort.ReadTo("\r");
                Debug.Print(_resp);

                // GRがエラーを返してきたとき
                if (_resp[3] == '!') {
                    ExceptionCount_Res++;
                    reg = _resp.Substring(4, 2);
                    var _err = System.Convert.ToInt32(reg, 16) * -1;
                    throw new ApplicationException((_err).ToString());
                }

                // BCCチェック
                if (!this._check_bcc(_resp)) {
                    ExceptionCount_Bcc++;
                    throw new ApplicationException("-2");
                }
            }catch (ApplicationException e) {
                throw new ApplicationException("ApplicationException \r\n" + e.Message);
            } catch (TimeoutException e) {
                ExceptionCount_Tmout++;
                throw new TimeoutException("TimeoutException  \r\n" + e.Message);
            } catch (Exception e) {
                ExceptionCount_Misc++;
                throw new Exception("Exception \r\n" + e.Message);
            }
        }


        /// <summary>
        /// Reads byte by byte until '\r', which is left out of the result. Each byte becomes the
        /// character with the same code, bypassing the port's Shift_JIS encoding. The limit counts
        /// the whole reply from the start of the call, not the gap between bytes. The loop polls
        /// continuously and does not sleep.
        /// </summary>
        public string _serialRead() {
            var responce = "";
            var tmp = "";

            var stopwatch = new Stopwatch();

            stopwatch.Reset();
            stopwatch.Start();

            while (true) {
                if (this._serialPort.BytesToRead > 0) {
                    tmp = Strings.ChrW(this._serialPort.ReadByte()).ToString();
                    if (tmp == "\r") {
                        break;
                    }

                    responce += tmp;
                }

                // Thrown as TimeoutException so the caller counts it under Tmout.
                if (stopwatch.ElapsedMilliseconds > this._serialPort.ReadTimeout) throw new TimeoutException("操作がタイムアウトしました。");
            }

            return responce;
       }

       /// <summary>
       /// Appends the XOR of every character as two uppercase hex digits. For example, "AB" gives
       /// 0x41 ^ 0x42 = 0x03, so the result is "AB03".
       /// </summary>
       private string _add_bcc(string st)
        {
            int bcc = 0;
            foreach (var c in st)
            {
                bcc ^= Strings.Asc(c);
            }

            bcc &= 0xFF;
            st = st + bcc.ToString("X2");

            return st;
        }

        /// <summary>
        /// XORs every character except the last two, which hold the received checksum. For a
        /// 10-character reply, indices 0 to 7 are XORed and compared with the hex value at 8 and 9.
        /// </summary>
        private bool _check_bcc(String ans) {
            int res = 0;
            int bcc = 0;
            int i = 0;
            foreach (var c in ans) {
                res ^= Strings.Asc(c);
                // The break happens right after the character at Length - 3 has been XORed, so the
                // checksum digits are never included.
                if (i > (ans.Length - 4)) {
                    break;
                }

                i = i + 1;
            }

            res &= 0xFF;
            bcc = System.Convert.ToInt32(ans.Substring(ans.Length - 2, 2), 16);
            bcc &= 0xFF;

            if (res != bcc) return false;
            return true;
        }
    }
}
