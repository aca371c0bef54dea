/* Stand-in for bvcmmdb_dll.dll, the Windows driver of the MDB interface, with a coin changer
 * (addresses 0x08 to 0x0D) and a bill validator (0x30 to 0x36) behind it. It keeps the devices'
 * state in this process, so that Form1 runs on a machine without the interface. The user's actions
 * are lines of the file named by MDB_STUB_INPUT (default /tmp/mdb_input.txt): "coin T", "bill T",
 * "return". Lines written before a command took place before it, so each command first reads them.
 * What the devices do goes one line each to stderr, or to the file named by MDB_STUB_LOG.
 * Build: gcc -shared -fPIC -o libbvcmmdb_dll.so bvcmmdb_dll.c */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MDB_IF_OK 0
#define MDB_IF_INVALID_HANDLE 1
#define MDB_IF_NO_RESPONSE 4
#define TUBE_FULL 50

static const unsigned char coin_setup[23] = {3, 0x18, 0x40, 5, 2, 0x00, 0x0F, 1, 2, 5, 20, 10};
static const unsigned char bill_setup[27] = {1, 0x18, 0x40, 0x00, 100, 2, 0x01, 0xF4, 0, 0, 0xFF,
                                             1, 5, 10, 20};

static unsigned char tubes[16] = {40, 40, 30, 20};
static unsigned int coins_enabled, bills_enabled, bills_escrow, stacked;
static int payout_busy, escrow_bill = -1, open_handle;
static unsigned char coin_events[64], bill_events[64];
static int coin_count, bill_count;
static long input_pos;

static const char *input_path(void)
{
    const char *path = getenv("MDB_STUB_INPUT");
    return path ? path : "/tmp/mdb_input.txt";
}

static void log_line(const char *format, ...)
{
    const char *path = getenv("MDB_STUB_LOG");
    FILE *out = path ? fopen(path, "a") : stderr;
    va_list args;
    if (!out)
        return;
    va_start(args, format);
    vfprintf(out, format, args);
    va_end(args);
    fputc('\n', out);
    if (out != stderr)
        fclose(out);
}

static void push(unsigned char *events, int *count, unsigned char value)
{
    if (*count < 64)
        events[(*count)++] = value;
}

static void insert_coin(int type)
{
    if (!(coins_enabled >> type & 1)) {
        log_line("coin %d refused", type);
        return;
    }
    /* A type without its routing bit has no tube and always goes to the cashbox. */
    if ((coin_setup[5] << 8 | coin_setup[6]) >> type & 1 && tubes[type] < TUBE_FULL) {
        tubes[type]++;
        push(coin_events, &coin_count, 0x40 | type);
    } else {
        push(coin_events, &coin_count, 0x50 | type);
    }
    push(coin_events, &coin_count, tubes[type]);
    log_line("coin %d taken", type);
}

static void insert_bill(int type)
{
    if (!(bills_enabled >> type & 1) || escrow_bill >= 0) {
        log_line("bill %d refused", type);
        return;
    }
    if (!(bills_escrow >> type & 1)) {
        push(bill_events, &bill_count, 0x80 | type);
        stacked++;
        log_line("bill %d stacked", type);
        return;
    }
    escrow_bill = type;
    push(bill_events, &bill_count, 0x90 | type);
    log_line("bill %d in escrow", type);
}

/* Reads the complete lines written to the input file since the last command. */
static void read_input(void)
{
    char line[64];
    int type;
    FILE *in = fopen(input_path(), "r");
    if (!in)
        return;
    fseek(in, 0, SEEK_END);
    if (ftell(in) < input_pos)
        input_pos = 0;
    fseek(in, input_pos, SEEK_SET);
    while (fgets(line, sizeof line, in) && strchr(line, '\n')) {
        input_pos = ftell(in);
        if (sscanf(line, "coin %d", &type) == 1 && type >= 0 && type < 16)
            insert_coin(type);
        else if (sscanf(line, "bill %d", &type) == 1 && type >= 0 && type < 16)
            insert_bill(type);
        else if (strncmp(line, "return", 6) == 0)
            push(coin_events, &coin_count, 0x01);
    }
    fclose(in);
}

static int reply(const unsigned char *data, int length, unsigned char *receive, int *receive_length)
{
    unsigned char sum = 0;
    for (int i = 0; i < length; i++)
        sum += receive[i] = data[i];
    receive[length] = sum;
    *receive_length = length + 1;
    return MDB_IF_OK;
}

static int poll(unsigned char *events, int *count, unsigned char *receive, int *receive_length)
{
    int length = *count;
    *count = 0;
    if (length == 0) {
        *receive_length = 0;
        return MDB_IF_OK;
    }
    return reply(events, length, receive, receive_length);
}

static int coin_changer(const unsigned char *command, unsigned char *receive, int *receive_length)
{
    unsigned char tube_status[18] = {0};
    int count, type, paid;
    switch (command[0]) {
    case 0x08:
        coin_count = payout_busy = 0;
        coins_enabled = 0;
        break;
    case 0x09:
        return reply(coin_setup, sizeof coin_setup, receive, receive_length);
    case 0x0A:
        memcpy(tube_status + 2, tubes, sizeof tubes);
        return reply(tube_status, sizeof tube_status, receive, receive_length);
    case 0x0B:
        payout_busy = 0;
        return poll(coin_events, &coin_count, receive, receive_length);
    case 0x0C:
        coins_enabled = command[1] << 8 | command[2];
        log_line("coin types enabled %04X", coins_enabled);
        break;
    case 0x0D:
        count = command[1] >> 4;
        type = command[1] & 0x0F;
        paid = count < tubes[type] ? count : tubes[type];
        tubes[type] -= paid;
        if (!payout_busy)
            push(coin_events, &coin_count, 0x02);
        payout_busy = 1;
        log_line("dispensed %d of coin %d", paid, type);
        break;
    }
    *receive_length = 0;
    return MDB_IF_OK;
}

static int bill_validator(const unsigned char *command, unsigned char *receive, int *receive_length)
{
    unsigned char stacker[2] = {stacked >> 8, stacked & 0xFF};
    switch (command[0]) {
    case 0x30:
        bill_count = bills_enabled = 0;
        escrow_bill = -1;
        break;
    case 0x31:
        return reply(bill_setup, sizeof bill_setup, receive, receive_length);
    case 0x33:
        return poll(bill_events, &bill_count, receive, receive_length);
    case 0x34:
        bills_enabled = command[1] << 8 | command[2];
        bills_escrow = command[3] << 8 | command[4];
        log_line("bill types enabled %04X", bills_enabled);
        break;
    case 0x35:
        if (escrow_bill >= 0) {
            push(bill_events, &bill_count, (command[1] ? 0x80 : 0xA0) | escrow_bill);
            log_line(command[1] ? "bill %d stacked" : "bill %d returned", escrow_bill);
            stacked += command[1] != 0;
            escrow_bill = -1;
        }
        break;
    case 0x36:
        return reply(stacker, sizeof stacker, receive, receive_length);
    }
    *receive_length = 0;
    return MDB_IF_OK;
}

int MDB_IF_ScanInterface(unsigned char *com_port)
{
    strcpy((char *)com_port, "COM1");
    return MDB_IF_OK;
}

int MDB_IF_OpenInterface(unsigned char *com_port, int *handle)
{
    FILE *in = fopen(input_path(), "r");
    input_pos = 0;
    if (in) {
        fseek(in, 0, SEEK_END);
        input_pos = ftell(in);
        fclose(in);
    }
    *handle = open_handle = 1;
    return MDB_IF_OK;
}

int MDB_IF_CloseInterface(int handle)
{
    if (handle != open_handle || handle == 0)
        return MDB_IF_INVALID_HANDLE;
    open_handle = 0;
    return MDB_IF_OK;
}

int MDB_IF_ExecCommand(int handle, unsigned char *command, int command_length,
                       unsigned char *receive, int *receive_length)
{
    /* Form1 receives into the command's own buffer: each command is read whole before a reply. */
    if (handle != open_handle || handle == 0)
        return MDB_IF_INVALID_HANDLE;
    read_input();
    if (command[0] >= 0x08 && command[0] <= 0x0D)
        return coin_changer(command, receive, receive_length);
    if (command[0] >= 0x30 && command[0] <= 0x36)
        return bill_validator(command, receive, receive_length);
    *receive_length = 0;
    return MDB_IF_NO_RESPONSE;
}
