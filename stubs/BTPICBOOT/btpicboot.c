/*
 * Stand-in for BTPICBOOT.dll, the maker's native library through which PIProviderLowLevel
 * (ModPIC.vb) talks to the PIC18 bootloader of a device over a serial port. Built as
 * libBTPICBOOT.so, the name under which Mono's DllImport finds "BTPICBOOT.dll" beside the
 * calling assembly. It speaks the bootloader's framing on the port named by the caller
 * ("COM7" is opened relative to the working folder, as Mono does):
 *   STX STX payload checksum ETX, STX = 0x0F, ETX = 0x04, DLE = 0x05 escapes any of the three
 *   inside payload and checksum; checksum = two's complement of the byte sum of the payload.
 * Commands (first payload byte): 0 version, 1 read flash, 2 write flash, 3 erase flash,
 * 4 read EEPROM, 5 write EEPROM; a command frame is cmd, count, address low/high/upper, data.
 * Results: >= 0 success (bytes received), negative on failure (-12: verify mismatch).
 */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <string.h>
#include <termios.h>
#include <unistd.h>

#define STX 0x0F
#define ETX 0x04
#define DLE 0x05

typedef struct
{
    unsigned char BootCmd;
    unsigned char BootDatLen;
    int BootAddr;
    unsigned char BytesPerBlock;
    unsigned char BytesPerAddr;
    short MaxRetrys;
} PIC;

static int _timeouts[1024];

static speed_t to_speed(int bitRate)
{
    switch (bitRate)
    {
        case 1200: return B1200;
        case 2400: return B2400;
        case 4800: return B4800;
        case 19200: return B19200;
        case 38400: return B38400;
        case 57600: return B57600;
        case 115200: return B115200;
        default: return B9600;
    }
}

int OpenPIC(const char *comPort, int bitRate, int readTimeOut)
{
    struct termios tio;
    int fd = open(comPort, O_RDWR | O_NOCTTY);
    if (fd < 0)
        return -1;
    if (tcgetattr(fd, &tio) == 0)
    {
        cfmakeraw(&tio);
        cfsetispeed(&tio, to_speed(bitRate));
        cfsetospeed(&tio, to_speed(bitRate));
        tcsetattr(fd, TCSANOW, &tio);
    }
    if (fd < 1024)
        _timeouts[fd] = readTimeOut > 0 ? readTimeOut : 1000;
    return fd;
}

short ClosePIC(int hComPort)
{
    return (short)(close(hComPort) == 0 ? 0 : -1);
}

static int put_escaped(unsigned char *out, int n, unsigned char b)
{
    if (b == STX || b == ETX || b == DLE)
        out[n++] = DLE;
    out[n++] = b;
    return n;
}

short SendPacket(int hComPort, unsigned char *packetData, short numOfBytes)
{
    unsigned char frame[1024];
    unsigned char sum = 0;
    int n = 0, i;
    frame[n++] = STX;
    frame[n++] = STX;
    for (i = 0; i < numOfBytes; i++)
    {
        sum += packetData[i];
        n = put_escaped(frame, n, packetData[i]);
    }
    n = put_escaped(frame, n, (unsigned char)(-sum));
    frame[n++] = ETX;
    return (short)(write(hComPort, frame, n) == n ? numOfBytes : -1);
}

static int read_byte(int fd, unsigned char *b)
{
    struct pollfd p = { fd, POLLIN, 0 };
    if (poll(&p, 1, fd < 1024 ? _timeouts[fd] : 1000) <= 0)
        return 0;
    return read(fd, b, 1) == 1;
}

/* Reads one frame; returns the payload length without the checksum, -2 on timeout, -3 on a bad checksum. */
short GetPacket(int hComPort, unsigned char *packetData, short numOfBytesLim)
{
    unsigned char buf[1024], b;
    unsigned char sum = 0;
    int n = 0, i;
    do
    {
        if (!read_byte(hComPort, &b))
            return -2;
    } while (b != STX);
    while (b == STX)
    {
        if (!read_byte(hComPort, &b))
            return -2;
    }
    while (b != ETX)
    {
        if (b == DLE && !read_byte(hComPort, &b))
            return -2;
        if (n < (int)sizeof(buf))
            buf[n++] = b;
        if (!read_byte(hComPort, &b))
            return -2;
    }
    for (i = 0; i < n; i++)
        sum += buf[i];
    if (n == 0 || sum != 0)
        return -3;
    n--;
    if (n > numOfBytesLim)
        n = numOfBytesLim;
    memcpy(packetData, buf, n);
    return (short)n;
}

short SendGetPacket(int hComPort, unsigned char *packetData, short numOfBytes, short numOfBytesLim, short numOfRetrys)
{
    unsigned char out[1024];
    short r = -1;
    int i;
    memcpy(out, packetData, numOfBytes);
    for (i = 0; i < (numOfRetrys > 0 ? numOfRetrys : 1); i++)
    {
        tcflush(hComPort, TCIFLUSH);
        if (SendPacket(hComPort, out, numOfBytes) < 0)
            return -1;
        r = GetPacket(hComPort, packetData, numOfBytesLim);
        if (r >= 0)
            return r;
    }
    return r;
}

static int header(const PIC *pic, unsigned char *out)
{
    int addr = pic->BootAddr * (pic->BytesPerAddr > 0 ? pic->BytesPerAddr : 1);
    out[0] = pic->BootCmd;
    out[1] = pic->BytesPerBlock > 0 ? pic->BootDatLen / pic->BytesPerBlock : pic->BootDatLen;
    out[2] = addr & 0xFF;
    out[3] = (addr >> 8) & 0xFF;
    out[4] = (addr >> 16) & 0xFF;
    return 5;
}

short WritePIC(int hComPort, PIC *lpPic, unsigned char *memData)
{
    unsigned char buf[300];
    int n = header(lpPic, buf);
    memcpy(buf + n, memData, lpPic->BootDatLen);
    return SendGetPacket(hComPort, buf, (short)(n + lpPic->BootDatLen), sizeof(buf), lpPic->MaxRetrys);
}

short ReadPIC(int hComPort, PIC *lpPic, unsigned char *memData)
{
    unsigned char buf[300];
    int n = header(lpPic, buf);
    short r = SendGetPacket(hComPort, buf, (short)n, sizeof(buf), lpPic->MaxRetrys);
    if (r < n + lpPic->BootDatLen)
        return r < 0 ? r : -1;
    memcpy(memData, buf + n, lpPic->BootDatLen);
    return r;
}

short VerifyPIC(int hComPort, PIC *lpPic, unsigned char *memData)
{
    unsigned char read[256];
    short r = ReadPIC(hComPort, lpPic, read);
    if (r < 0)
        return r;
    return (short)(memcmp(read, memData, lpPic->BootDatLen) == 0 ? r : -12);
}
