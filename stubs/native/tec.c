/* Stand-in for the Peltier (TEC) board behind the hardware layer \SDMemory\PRILATEC\RFM340-DLL.DLL:
   TEC_Status, TEC_Reset, TEC_Send_Command and Peltier_Output. It plays a sample stage at a fixed
   ambient of 22 'C: on every block exchange the stage moves towards the aim temperature it was sent,
   by the time elapsed since the last exchange. Probes are Pt100 (reported in ohm).
   Block sent (8 bytes): command 1, flags (1 drive on, 2 hold drive fixed, 4 fans on), fan power %,
   0, aim 'C (float). Block returned (44 bytes): 7 probe resistances (float: prism, ext ambient,
   spare1, spare2, combination, peltier control, hot side), VOut, VOutMon (float), PCB 'C (signed),
   flags (1 presser down), probe error, version major, minor, 0, fan raw speed (uint16).
   The presser is up while the file presser-up exists in $INSTRUMENT_STUBS (default
   /SDMemory/PRILATEC/stubs); bringing it down applies sample water at 20 'C. */
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <sys/stat.h>

#define AMB 22.0
#define GAIN 4.0 /* 'C per volt */
#define VMAX 15.0

static int output, drive, fix, fanon, fanpower, down = 1, lastcommand, lastack, started;
static double aim = AMB, volt, tcont = AMB, prism = AMB, sample = AMB;
static struct timespec last;

static double ohm(double t) { return 100.0 * (1 + 3.9083e-3 * t - 5.775e-7 * t * t); }

static int presserup(void)
{
    char p[512];
    struct stat s;
    const char *d = getenv("INSTRUMENT_STUBS");
    strcpy(p, d && *d ? d : "/SDMemory/PRILATEC/stubs");
    strcat(p, "/presser-up");
    return !stat(p, &s);
}

static void advance(void)
{
    struct timespec now;
    double dt;
    clock_gettime(CLOCK_MONOTONIC, &now);
    dt = started ? now.tv_sec - last.tv_sec + (now.tv_nsec - last.tv_nsec) / 1e9 : 0;
    last = now;
    started = 1;
    if (dt > 10) dt = 10;
    if (down == presserup()) {
        down = !down;
        if (down) { sample += (20 - sample) * 0.5; prism += (20 - prism) * 0.2; }
    }
    for (; dt > 0; dt -= 0.1) {
        if (!output || !drive) volt = 0;
        else if (!fix) volt = (aim - AMB) / GAIN + (aim - tcont);
        if (volt > VMAX) volt = VMAX;
        if (volt < -VMAX) volt = -VMAX;
        tcont += (AMB + GAIN * volt - tcont) * 0.1 / 30;
        prism += (tcont - 0.03 * (tcont - AMB) - prism) * 0.1 / 20;
        sample += (prism - sample) * 0.1 / 5;
    }
}

int Peltier_Output(int Status)
{
    output = Status != 0;
    return 0;
}

int TEC_Reset(void)
{
    lastcommand = lastack = 0;
    return 0;
}

int TEC_Status(short *OpenStatus, short *TecCommand, short *TECAck, short *TECHandles)
{
    *OpenStatus = 1;
    *TecCommand = lastcommand;
    *TECAck = lastack;
    *TECHandles = 1;
    return 0;
}

int TEC_Send_Command(short LengthOfCommand, unsigned char *TECCommand, short LengthofRXBuffer,
                     unsigned char *RXBuffer, unsigned char *Reply)
{
    float f[9];
    double a = volt < 0 ? -volt : volt;
    int i, speed;
    if (LengthOfCommand < 8 || LengthofRXBuffer < 44 || TECCommand[0] != 1) {
        Reply[0] = lastack = 0x15;
        return 0;
    }
    advance();
    lastcommand = TECCommand[0];
    drive = TECCommand[1] & 1;
    fix = TECCommand[1] & 2;
    fanon = TECCommand[1] & 4;
    fanpower = TECCommand[2] > 100 ? 100 : TECCommand[2];
    memcpy(f, TECCommand + 4, 4);
    aim = f[0];
    f[0] = ohm(prism);
    f[1] = ohm(AMB);
    f[2] = ohm(AMB + 3 + 0.1 * a);
    f[3] = ohm(AMB + 1);
    f[4] = ohm(sample);
    f[5] = ohm(tcont);
    f[6] = ohm(AMB + 0.8 * a + (fanon ? (100 - fanpower) * 0.05 : 10));
    f[7] = volt;
    f[8] = volt * 0.98;
    memcpy(RXBuffer, f, 36);
    RXBuffer[36] = (signed char)(AMB + 8 + 0.2 * a);
    RXBuffer[37] = down;
    RXBuffer[38] = 0;
    RXBuffer[39] = 1;
    RXBuffer[40] = 2;
    RXBuffer[41] = 0;
    speed = fanon ? fanpower * 40 : 0;
    RXBuffer[42] = speed & 0xff;
    RXBuffer[43] = speed >> 8;
    for (i = 44; i < LengthofRXBuffer; i++) RXBuffer[i] = 0;
    Reply[0] = lastack = 6;
    return 44;
}
