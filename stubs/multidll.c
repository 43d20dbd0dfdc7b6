/*
 * Stand-in for the terminal maker's multidll.dll and for the data terminals on the serial line,
 * which can't be had here. The build compiles it into the multidll resource, which the program
 * writes beside itself as multidll.dll and loads. Only the members that OneTwoComm calls are here.
 *
 * The terminals are folders: the folder named by MULTIDLL_TERMINALS (when unset, "terminals" in
 * the working folder) holds COM<N> for each serial port that is there, and COM<N>/<X> for each
 * terminal with address X that answers on that port; that folder holds the terminal's files.
 * File names on a terminal are matched without regard to case.
 */
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

#define STAND_IN_VERSION 1
#define PACKET_SIZE 256
#define DIR_BUFFER_SIZE 2048 /* MAX_DIRSIZE of Settings.TranslateUploadWildcards */
#define NO_BYTE 0xFF

/* COMMUNICATION_RETURNCODE */
#define SUCCESSFULLY 0x00
#define ONE_PACKET 0x01
#define TIME_OUT 0x04
#define FILE_DOES_NOT_EXIST 0x30
#define FILE_ALREADY_EXISTS 0x33
#define FILE_OPEN_ERROR 0x34

/* COMMUNICATIONMODE_ENUM */
#define CREATE_NEW_FILE 0
#define APPEND_TO_FILE 2

#define STX 0x02
#define ACK 0x06
#define BEL 0x07
#define NAK 0x15

static int time_out, esc_delay, nak_delay;
static int save_mode = CREATE_NEW_FILE;
static int open_port; /* 0 while no port is open */

static FILE *transfer_from, *transfer_to;
static int transfer_total, transfer_bytes, transfer_packets;

static unsigned char frame[128];
static int frame_length;
static int answer = NO_BYTE;

static void port_folder(int port, char *path, size_t size)
{
    const char *root = getenv("MULTIDLL_TERMINALS");
    snprintf(path, size, "%s/COM%d", root != NULL && *root != 0 ? root : "terminals", port);
}

static int is_folder(const char *path)
{
    struct stat info;
    return stat(path, &info) == 0 && S_ISDIR(info.st_mode);
}

static int is_file(const char *folder, const char *name)
{
    char path[4096];
    struct stat info;
    snprintf(path, sizeof path, "%s/%s", folder, name);
    return stat(path, &info) == 0 && S_ISREG(info.st_mode);
}

/* The folder of the terminal at that address when it answers on the open port. */
static int terminal_folder(int port, unsigned char address, char *path, size_t size)
{
    char port_path[4096];
    if (port != open_port)
        return 0;
    port_folder(port, port_path, sizeof port_path);
    snprintf(path, size, "%s/%c", port_path, address);
    return is_folder(path);
}

/* The path of the terminal's file of that name, in the case it is stored in; 1 when it exists. */
static int terminal_file(const char *folder, const char *name, char *path, size_t size)
{
    DIR *dir = opendir(folder);
    struct dirent *entry;
    int found = 0;

    snprintf(path, size, "%s/%s", folder, name);
    while (dir != NULL && !found && (entry = readdir(dir)) != NULL)
        if (strcasecmp(entry->d_name, name) == 0 && is_file(folder, entry->d_name)) {
            snprintf(path, size, "%s/%s", folder, entry->d_name);
            found = 1;
        }
    if (dir != NULL)
        closedir(dir);
    return found;
}

static void end_transfer(void)
{
    if (transfer_from != NULL)
        fclose(transfer_from);
    if (transfer_to != NULL)
        fclose(transfer_to);
    transfer_from = transfer_to = NULL;
}

static size_t send_packet(void)
{
    char buffer[PACKET_SIZE];
    size_t count = fread(buffer, 1, sizeof buffer, transfer_from);
    if (count > 0) {
        fwrite(buffer, 1, count, transfer_to);
        transfer_bytes += (int)count;
        transfer_packets++;
    }
    return count;
}

/* Opens both ends of a transfer and sends the first packet. */
static int start_transfer(const char *from, const char *to, const char *to_mode)
{
    transfer_from = fopen(from, "rb");
    transfer_to = transfer_from != NULL ? fopen(to, to_mode) : NULL;
    if (transfer_to == NULL) {
        end_transfer();
        return FILE_OPEN_ERROR;
    }
    fseek(transfer_from, 0, SEEK_END);
    transfer_total = (int)ftell(transfer_from);
    rewind(transfer_from);
    transfer_bytes = transfer_packets = 0;
    send_packet();
    return SUCCESSFULLY;
}

/* Sends the next packet: ONE_PACKET while bytes remain, SUCCESSFULLY once the file is complete. */
static int next_packet(int *byte_count, int *packet_count)
{
    int more = transfer_from != NULL && transfer_bytes < transfer_total && send_packet() > 0
               && transfer_bytes < transfer_total;
    *byte_count = transfer_bytes;
    *packet_count = transfer_packets;
    if (more)
        return ONE_PACKET;
    end_transfer();
    return SUCCESSFULLY;
}

int HM_version(void) { return STAND_IN_VERSION; }
void HM_set_time_out(int delay_time) { time_out = delay_time; }
void HM_set_ESC_delay(int delay_time) { esc_delay = delay_time; }
void HM_set_NAK_delay(int delay_time) { nak_delay = delay_time; }
void HM_set_upload_file_save_mode(int mode) { save_mode = mode; }

int HM_OpenCommPort(int port, int baud, int databits, int parity, int stopbits)
{
    char path[4096];
    port_folder(port, path, sizeof path);
    if (!is_folder(path))
        return 0;
    open_port = port;
    frame_length = 0;
    answer = NO_BYTE;
    return 1;
}

void HM_CloseCommPort(int port)
{
    if (port == open_port)
        open_port = 0;
    end_transfer();
}

int HM_download1(int port, unsigned char address, const char *sour_name, const char *dest_name,
                 int *total)
{
    char folder[4096], path[4096];
    const char *name = dest_name;
    int result;

    end_transfer();
    if (!terminal_folder(port, address, folder, sizeof folder))
        return TIME_OUT;
    if (name == NULL || *name == 0) {
        name = sour_name + strlen(sour_name);
        while (name > sour_name && name[-1] != '/' && name[-1] != '\\')
            name--;
    }
    terminal_file(folder, name, path, sizeof path);
    result = start_transfer(sour_name, path, "wb");
    *total = transfer_total;
    return result;
}

int HM_download2(int *byte_count, int *packet_count) { return next_packet(byte_count, packet_count); }

int HM_upload1(int port, unsigned char address, const char *sour_name, char *dest_name)
{
    char folder[4096], path[4096];
    struct stat info;

    end_transfer();
    if (!terminal_folder(port, address, folder, sizeof folder))
        return TIME_OUT;
    if (!terminal_file(folder, sour_name, path, sizeof path))
        return FILE_DOES_NOT_EXIST;
    if (save_mode == CREATE_NEW_FILE && stat(dest_name, &info) == 0)
        return FILE_ALREADY_EXISTS;
    return start_transfer(path, dest_name, save_mode == APPEND_TO_FILE ? "ab" : "wb");
}

int HM_upload2(int *byte_count, int *packet_count) { return next_packet(byte_count, packet_count); }

int HM_file_exist(int port, unsigned char address, const char *fn, int *length)
{
    char folder[4096], path[4096];
    struct stat info;

    if (!terminal_folder(port, address, folder, sizeof folder))
        return TIME_OUT;
    if (!terminal_file(folder, fn, path, sizeof path) || stat(path, &info) != 0)
        return FILE_DOES_NOT_EXIST;
    *length = (int)info.st_size;
    return SUCCESSFULLY;
}

int HM_delete(int port, unsigned char address, const char *file_name)
{
    char folder[4096], path[4096];

    if (!terminal_folder(port, address, folder, sizeof folder))
        return TIME_OUT;
    if (!terminal_file(folder, file_name, path, sizeof path) || remove(path) != 0)
        return FILE_DOES_NOT_EXIST;
    return SUCCESSFULLY;
}

/* The terminal's file names, one a line, as many as fit in the caller's buffer. */
int HM_dir(int port, unsigned char address, char *buffer)
{
    char folder[4096];
    DIR *dir;
    struct dirent *entry;
    size_t used = 0, length;

    if (!terminal_folder(port, address, folder, sizeof folder))
        return TIME_OUT;
    buffer[0] = 0;
    dir = opendir(folder);
    while (dir != NULL && (entry = readdir(dir)) != NULL) {
        length = strlen(entry->d_name);
        if (used + length + 2 >= DIR_BUFFER_SIZE || !is_file(folder, entry->d_name))
            continue;
        memcpy(buffer + used, entry->d_name, length);
        memcpy(buffer + used + length, "\r\n", 3);
        used += length + 2;
    }
    if (dir != NULL)
        closedir(dir);
    return SUCCESSFULLY;
}

/* Answers a whole frame as SendCommand builds it: BEL and the address, or STX, the command, the
   two checksum bytes and the address. The address byte has the high bit set and ends the frame. */
static void answer_frame(int port)
{
    char folder[4096];
    int command_length = frame_length - 4, sum = frame[frame_length - 1] + command_length, i;

    if (!terminal_folder(port, frame[frame_length - 1] & 0x7F, folder, sizeof folder))
        return;
    if (frame[0] == BEL) {
        answer = ACK;
        return;
    }
    for (i = 1; i <= command_length; i++)
        sum += frame[i];
    sum %= 256;
    answer = command_length >= 0 && frame[frame_length - 3] == (0x40 | sum >> 4)
                     && frame[frame_length - 2] == (0x40 | (sum & 0x0F))
                 ? ACK
                 : NAK;
}

void HC_putch(int port, unsigned char byte)
{
    if (frame_length == 0 && byte != BEL && byte != STX)
        return; /* outside a frame, such as the ACK that follows a reply */
    if (frame_length < (int)sizeof frame)
        frame[frame_length++] = byte;
    if (frame_length > 1 && (byte & 0x80) != 0) {
        answer_frame(port);
        frame_length = 0;
    }
}

unsigned char HC_getch(int port)
{
    int byte = answer;
    answer = NO_BYTE;
    return (unsigned char)byte;
}
