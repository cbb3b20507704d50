/* Stand-in for the LE test equipment (an upper tester) of Bluetooth LE direct test mode: sends the
 * test commands over a serial port, in the 2-wire UART protocol or as UART HCI command packets,
 * and prints each answer. With socat's pty pair it drives the uEnergyTest app's tester interface.
 *
 *   letester PORT BAUD two-wire|hci COMMAND...
 *   COMMAND: reset | rx CH | tx CH LEN PAYLOAD | end | wait MS
 *
 * Exit code 0 when every command was answered with success. */
#include <fcntl.h>
#include <poll.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <termios.h>
#include <unistd.h>

static int fd, hci;

static int read_bytes(unsigned char *buf, int n)
{
    int got = 0;
    struct pollfd p = { .fd = fd, .events = POLLIN };
    while (got < n) {
        if (poll(&p, 1, 3000) <= 0)
            return -1;
        int r = read(fd, buf + got, n - got);
        if (r <= 0)
            return -1;
        got += r;
    }
    return 0;
}

/* Sends one command and prints the answer; returns 0 on a success answer. */
static int command(const char *name, int opcode, int cmd2w, const unsigned char *params, int plen)
{
    unsigned char out[8], in[260];
    int n;

    if (hci) {
        out[0] = 0x01; out[1] = opcode & 0xFF; out[2] = opcode >> 8; out[3] = plen;
        memcpy(out + 4, params, plen);
        n = 4 + plen;
    } else {
        out[0] = cmd2w >> 8; out[1] = cmd2w & 0xFF;
        n = 2;
    }
    printf("> %s:", name);
    for (int i = 0; i < n; i++)
        printf(" %02X", out[i]);
    printf("\n");
    if (write(fd, out, n) != n) {
        perror("write");
        return 1;
    }
    if (hci) {
        /* Command Complete: 04 0E len, then commands allowed, opcode, status, return params. */
        if (read_bytes(in, 3) || in[0] != 0x04 || read_bytes(in + 3, in[2])) {
            printf("< no answer\n");
            return 1;
        }
        int status = in[6];
        printf("< Command Complete opcode 0x%04X status 0x%02X", in[4] | in[5] << 8, status);
        if (in[2] >= 6)
            printf(" packets %d", in[7] | in[8] << 8);
        printf("\n");
        return status != 0;
    }
    if (read_bytes(in, 2)) {
        printf("< no answer\n");
        return 1;
    }
    int ev = in[0] << 8 | in[1];
    if (ev & 0x8000) {
        printf("< LE_Packet_Report_Event: %d packets\n", ev & 0x7FFF);
        return 0;
    }
    printf("< LE_Test_Status_Event: %s\n", ev & 1 ? "error" : "success");
    return ev & 1;
}

int main(int argc, char **argv)
{
    struct termios t;
    int failed = 0;

    if (argc < 4) {
        fprintf(stderr, "usage: %s PORT BAUD two-wire|hci reset | rx CH | tx CH LEN PAYLOAD | end | wait MS ...\n", argv[0]);
        return 2;
    }
    fd = open(argv[1], O_RDWR | O_NOCTTY);
    if (fd < 0) {
        perror(argv[1]);
        return 2;
    }
    tcgetattr(fd, &t);
    cfmakeraw(&t);
    speed_t speeds[] = { B9600, B19200, B38400, B57600, B115200 };
    const char *names[] = { "9600", "19200", "38400", "57600", "115200" };
    for (int i = 0; i < 5; i++)
        if (!strcmp(argv[2], names[i]))
            cfsetspeed(&t, speeds[i]);
    tcsetattr(fd, TCSANOW, &t);
    hci = !strcmp(argv[3], "hci");

    for (int i = 4; i < argc; i++) {
        const char *c = argv[i];
        int a = i + 1 < argc ? atoi(argv[i + 1]) : 0;
        if (!strcmp(c, "reset")) {
            failed |= command("reset", 0x0C03, 0x0000, NULL, 0);
        } else if (!strcmp(c, "rx") && i + 1 < argc) {
            unsigned char p[1] = { a };
            failed |= command("receiver test", 0x201D, 1 << 14 | (a & 0x3F) << 8, p, 1);
            i += 1;
        } else if (!strcmp(c, "tx") && i + 3 < argc) {
            unsigned char p[3] = { a, atoi(argv[i + 2]), atoi(argv[i + 3]) };
            failed |= command("transmitter test", 0x201E, 2 << 14 | (p[0] & 0x3F) << 8 | (p[1] & 0x3F) << 2 | (p[2] & 3), p, 3);
            i += 3;
        } else if (!strcmp(c, "end")) {
            failed |= command("test end", 0x201F, 0xC000, NULL, 0);
        } else if (!strcmp(c, "wait") && i + 1 < argc) {
            usleep(a * 1000);
            i += 1;
        } else {
            fprintf(stderr, "unknown command '%s'\n", c);
            return 2;
        }
    }
    close(fd);
    return failed;
}
