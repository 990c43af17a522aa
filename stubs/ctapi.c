/* Stand-in for a CT-API card terminal with one slot: CT_init, CT_data and CT_close as the CT-API
   declares them, answering the commands of CommandCollection as a terminal with that card does.
   Built as libctapi.so, a DLL name to hand to ReadCard, and as libCT8751.so, which Mono loads for
   Lib "CT8751.dll". The card is the folder named by CTAPI_CARD: a file KVK holds a KVK's data,
   EF.PD and EF.VD an eGK's; a folder with neither is a card the terminal can't tell, and no folder
   is no card. With CTAPI_MOBILE=1 it is a mobile terminal, which keeps the data it read in that
   folder, and ERASE BINARY deletes it. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef unsigned char IU8;
typedef unsigned short IU16;
typedef signed char IS8;

#define OK 0
#define ERR_INVALID -1
#define ERR_MEMORY -11

static char file_path[4096];

static const char *card_file(const char *name)
{
    snprintf(file_path, sizeof file_path, "%s/%s", getenv("CTAPI_CARD"), name);
    return file_path;
}

/* 0 no card, 1 KVK, 2 eGK, 3 a card the terminal can't tell */
static int card_type(void)
{
    if (!getenv("CTAPI_CARD") || access(getenv("CTAPI_CARD"), F_OK) != 0)
        return 0;
    if (access(card_file("KVK"), R_OK) == 0)
        return 1;
    return access(card_file("EF.PD"), R_OK) == 0 ? 2 : 3;
}

/* The answer is the content of the card's file name, if any, and the status word. */
static IS8 answer(const char *name, IU8 sw1, IU8 sw2, IU16 *lenr, IU8 *resp)
{
    IU16 n = 0;
    FILE *f;
    if (name) {
        if (!(f = fopen(card_file(name), "rb")))
            return answer(NULL, 0x6A, 0x82, lenr, resp);
        n = fread(resp, 1, *lenr - 2, f);
        if (fgetc(f) != EOF) {
            fclose(f);
            return ERR_MEMORY;
        }
        fclose(f);
    }
    resp[n] = sw1;
    resp[n + 1] = sw2;
    *lenr = n + 2;
    return OK;
}

/* A terminal number stays taken from CT_init until CT_close. */
static char opened[65536];

IS8 CT_init(IU16 ctn, IU16 pn)
{
    if (opened[ctn])
        return ERR_INVALID;
    opened[ctn] = 1;
    return OK;
}

IS8 CT_close(IU16 ctn)
{
    opened[ctn] = 0;
    return OK;
}

IS8 CT_data(IU16 ctn, IU8 *dad, IU8 *sad, IU16 lenc, IU8 *cmd, IU16 *lenr, IU8 *resp)
{
    int type = card_type();
    int mobile = getenv("CTAPI_MOBILE") && strcmp(getenv("CTAPI_MOBILE"), "1") == 0;
    IU8 to = *dad;
    if (lenc < 4 || *lenr < 2)
        return ERR_INVALID;
    *dad = *sad;
    *sad = to;
    if (to == 1 && cmd[0] == 0x20) {
        switch (cmd[1]) {
        case 0x11: /* RESET CT */
            return answer(NULL, mobile ? 0x95 : 0x90, 0x00, lenr, resp);
        case 0x12: /* REQUEST ICC: 90 00 a memory card, 90 01 a processor card */
            if (type == 0)
                return answer(NULL, 0x62, 0x00, lenr, resp);
            if (type == 3)
                return answer(NULL, 0x64, 0x00, lenr, resp);
            return answer(NULL, 0x90, type == 2, lenr, resp);
        case 0x15: /* EJECT ICC */
            return answer(NULL, 0x90, 0x00, lenr, resp);
        }
    } else if (to == 0 && (type == 1 || type == 2)) {
        switch (cmd[1]) {
        case 0xA4: /* SELECT of the application D2 76 00 00 01 01 (KVK) or 02 (eGK) */
            if (lenc >= 11 && memcmp(cmd + 5, "\xD2\x76\x00\x00\x01", 5) == 0 && cmd[10] == type)
                return answer(NULL, 0x90, 0x00, lenr, resp);
            return answer(NULL, 0x6A, 0x82, lenr, resp);
        case 0xB0: /* READ BINARY, on the eGK by short file identifier: 81 EF.PD, 82 EF.VD */
            if (type == 1 && cmd[2] == 0x00)
                return answer("KVK", 0x90, 0x00, lenr, resp);
            if (type == 2 && (cmd[2] == 0x81 || cmd[2] == 0x82))
                return answer(cmd[2] == 0x81 ? "EF.PD" : "EF.VD", 0x90, 0x00, lenr, resp);
            return answer(NULL, 0x6A, 0x82, lenr, resp);
        case 0x0E: /* ERASE BINARY: a mobile terminal deletes the data it keeps */
            if (!mobile)
                return answer(NULL, 0x6A, 0x81, lenr, resp);
            unlink(card_file("KVK"));
            unlink(card_file("EF.PD"));
            unlink(card_file("EF.VD"));
            return answer(NULL, 0x90, 0x00, lenr, resp);
        }
    }
    return answer(NULL, 0x6D, 0x00, lenr, resp);
}
