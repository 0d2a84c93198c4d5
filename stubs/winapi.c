/* Stand-in for the Windows side of kernel32.dll and user32.dll on this machine (POSIX):
   only the calls that Dorrivik's WinAPI class declares, each doing its work with POSIX calls.
   Handles are file descriptors; a process handle is its pid. */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <signal.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/resource.h>
#include <sys/wait.h>
#include <unistd.h>

typedef struct {
	int cb;
	char *lpReserved, *lpDesktop, *lpTitle;
	int dwX, dwY, dwXSize, dwYSize, dwXCountChars, dwYCountChars, dwFillAttribute, dwFlags;
	short wShowWindow, cbReserved2;
	void *lpReserved2;
	intptr_t hStdInput, hStdOutput, hStdError;
} STARTUPINFO;

typedef struct {
	intptr_t hProcess, hThread;
	int dwProcessId, dwThreadId;
} PROCESS_INFORMATION;

int CreatePipe(intptr_t *read_end, intptr_t *write_end, void *attributes, int size)
{
	int fds[2];
	if (pipe(fds) != 0)
		return 0;
	*read_end = fds[0];
	*write_end = fds[1];
	return 1;
}

int DuplicateHandle(void *source_process, intptr_t source, void *target_process, intptr_t *target, int access, int inherit, int options)
{
	int fd = fcntl((int)source, inherit ? F_DUPFD : F_DUPFD_CLOEXEC, 3);
	if (fd < 0)
		return 0;
	*target = fd;
	return 1;
}

/* The Windows priority classes, as nice values. */
static int nice_value(int flags)
{
	if (flags & 0x40) return 19;
	if (flags & 0x4000) return 10;
	if (flags & 0x8000) return -5;
	if (flags & 0x80) return -10;
	if (flags & 0x100) return -20;
	return 0;
}

/* Splits a command line the Windows way into words: blanks separate arguments, double quotes group
   and are dropped; backslashes become slashes. */
static char **split_command_line(char *words)
{
	char **argv = calloc(strlen(words) / 2 + 2, sizeof(char *)), *out = words;
	int argc = 0, quoted = 0, in_word = 0;
	for (const char *p = words; *p; p++) {
		if ((*p == ' ' || *p == '\t') && !quoted) {
			if (in_word)
				*out++ = '\0';
			in_word = 0;
			continue;
		}
		if (!in_word)
			argv[argc++] = out;
		in_word = 1;
		if (*p == '"')
			quoted = !quoted;
		else
			*out++ = *p == '\\' ? '/' : *p;
	}
	*out = '\0';
	return argv;
}

int CreateProcess(const char *application, const char *command_line, void *process_attributes, void *thread_attributes,
	int inherit, int flags, void *environment, const char *directory, STARTUPINFO *startup, PROCESS_INFORMATION *info)
{
	char *words = strdup(command_line), **argv = split_command_line(words);
	int report[2], error = 0, failed = 1;
	pid_t pid = -1;
	if (argv[0] != NULL && pipe2(report, O_CLOEXEC) == 0) {
		pid = fork();
		if (pid == 0) {
			setpriority(PRIO_PROCESS, 0, nice_value(flags));
			if (startup->dwFlags & 0x100) {
				int std[3] = { (int)startup->hStdInput, (int)startup->hStdOutput, (int)startup->hStdError };
				for (int i = 0; i < 3; i++)
					std[i] = fcntl(std[i], F_DUPFD_CLOEXEC, 3);
				for (int i = 0; i < 3; i++)
					dup2(std[i], i);
			}
			close_range(3, report[1] - 1, 0);
			close_range(report[1] + 1, ~0U, 0);
			execvp(argv[0], argv);
			error = errno;
			write(report[1], &error, sizeof error);
			_exit(127);
		}
		close(report[1]);
		failed = pid < 0 || read(report[0], &error, sizeof error) > 0;
		close(report[0]);
	}
	free(argv);
	free(words);
	if (failed) {
		if (pid > 0)
			waitpid(pid, NULL, 0);
		/* The last error, as Windows numbers it: access denied is 5; file not found is 2 in both. */
		if (error)
			errno = error == EACCES ? 5 : error;
		return 0;
	}
	info->hProcess = info->hThread = pid;
	info->dwProcessId = info->dwThreadId = pid;
	return 1;
}

int PeekNamedPipe(intptr_t pipe, void **buffer, unsigned size, unsigned *read, unsigned *available, unsigned *left)
{
	int waiting = 0;
	if (ioctl((int)pipe, FIONREAD, &waiting) != 0)
		return 0;
	*read = 0;
	*available = waiting;
	*left = 0;
	return 1;
}

int ReadFile(intptr_t file, void *buffer, unsigned size, unsigned *bytes_read, unsigned overlapped)
{
	ssize_t n = read((int)file, buffer, size);
	*bytes_read = n < 0 ? 0 : n;
	return n >= 0;
}

/* WAIT_OBJECT_0 + index once one of the processes has ended, WAIT_TIMEOUT (258) after the given milliseconds. */
int WaitForMultipleObjects(int count, intptr_t *handles, int wait_all, int milliseconds)
{
	for (int waited = 0;; waited++) {
		for (int i = 0; i < count; i++)
			if (waitpid((pid_t)handles[i], NULL, WNOHANG) != 0)
				return i;
		if (waited >= milliseconds)
			return 258;
		usleep(1000);
	}
}

int TerminateProcess(intptr_t process, int exit_code)
{
	return kill((pid_t)process, SIGKILL) == 0;
}

int CloseHandle(intptr_t handle)
{
	return 1;
}

/* There are no windows here: nothing is posted. */
int PostMessageW(void *window, int message, intptr_t wparam, intptr_t lparam)
{
	return 0;
}
