/* Stand-in for the scale vendors' driver pos_ad_dll.dll that the iSmart scale
   (C:\iSmartSystem\pos_ad_dll.dll, the *_stdcall entries) and the DIGI RM-5800 scale
   (C:\WINDOWS\digi\pos_ad_dll.dll) are read through. Built as libpos_ad_dll.so beside the program;
   UFIDA.Retail.NPos.DigitalScale.dll.config maps both names to it. No such scale is connected
   here: every call answers -1 (no scale), so no weight is read, and zeroing and taring fail. */

int read_standard_stdcall(unsigned char *buffer) { return -1; }
int send_zero_stdcall(void) { return -1; }
int send_tare_stdcall(char *tare) { return -1; }
int clear_tare_stdcall(char *tare) { return -1; }

int read_standard(unsigned char *buffer) { return -1; }
int send_zero(void) { return -1; }
int send_tare(char *tare) { return -1; }
int clear_tare(void) { return -1; }
