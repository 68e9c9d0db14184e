/*
 * Stands in for the Windows Service Control Manager (advapi32.dll) on Mono: UCServer.exe.config
 * maps advapi32.dll to this library (libscm.so). It has only the functions modUcServer.vb
 * declares: OpenSCManagerA, CreateServiceA, OpenServiceA, StartServiceA, ControlService,
 * DeleteService and CloseServiceHandle.
 *
 * Its service database is where Windows keeps it, the registry key
 * HKLM\SYSTEM\CurrentControlSet\Services\<name> (values DisplayName, ImagePath, Type, Start,
 * ErrorControl, ObjectName), written in Mono's registry store ($MONO_REGISTRY_PATH, else
 * /etc/mono/registry), so that Microsoft.Win32.Registry reads the services back.
 * A service runs its ImagePath under mono-service; mono-service's lock file service.lock in the
 * key's folder holds its process id, which a stop signals (SIGTERM).
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <pthread.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/types.h>
#include <sys/wait.h>
#include <unistd.h>

#define MAX_HANDLES 256
#define SERVICE_CONTROL_STOP 1
#define SERVICE_STOPPED 1
#define SERVICE_STOP_PENDING 3
#define SERVICE_WIN32_OWN_PROCESS 16

typedef struct {
	int dwServiceType, dwCurrentState, dwControlsAccepted, dwWin32ExitCode,
		dwServiceSpecificExitCode, dwCheckPoint, dwWaitHint;
} SERVICE_STATUS;

/* handle n (1..MAX_HANDLES) is slot n-1: a manager (name "") or a service */
static struct { int used; char name[256]; } handles[MAX_HANDLES];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int new_handle(const char *name)
{
	int i, h = 0;
	pthread_mutex_lock(&lock);
	for (i = 0; i < MAX_HANDLES; i++) {
		if (!handles[i].used) {
			handles[i].used = 1;
			snprintf(handles[i].name, sizeof handles[i].name, "%s", name);
			h = i + 1;
			break;
		}
	}
	pthread_mutex_unlock(&lock);
	return h;
}

/* the service name of handle h, or NULL (bManager: h must be a manager handle instead) */
static const char *handle_name(int h, int bManager)
{
	if (h < 1 || h > MAX_HANDLES || !handles[h - 1].used) return NULL;
	if ((handles[h - 1].name[0] == 0) != (bManager != 0)) return NULL;
	return handles[h - 1].name;
}

/* Mono keeps key names in lower case: <store>/LocalMachine/system/currentcontrolset/services */
static void key_dir(char *out, size_t n, const char *service)
{
	const char *store = getenv("MONO_REGISTRY_PATH");
	char *p;
	snprintf(out, n, "%s/LocalMachine/system/currentcontrolset/services%s%s",
		store && *store ? store : "/etc/mono/registry", service ? "/" : "", service ? service : "");
	for (p = strstr(out, "/LocalMachine/") + 14; *p; p++) *p = tolower((unsigned char)*p);
}

static void make_dirs(const char *path)
{
	char tmp[4096], *p;
	snprintf(tmp, sizeof tmp, "%s", path);
	for (p = tmp + 1; *p; p++) {
		if (*p == '/') { *p = 0; mkdir(tmp, 0755); *p = '/'; }
	}
	mkdir(tmp, 0755);
}

static int exists(const char *path)
{
	struct stat st;
	return stat(path, &st) == 0;
}

static void put_value(FILE *f, const char *name, const char *type, const char *value)
{
	fprintf(f, "<value name=\"%s\"\ntype=\"%s\">", name, type);
	for (; *value; value++) {
		switch (*value) {
		case '&': fputs("&amp;", f); break;
		case '<': fputs("&lt;", f); break;
		case '>': fputs("&gt;", f); break;
		case '"': fputs("&quot;", f); break;
		default: fputc(*value, f);
		}
	}
	fputs("</value>\n", f);
}

/* reads the string value sName from the key's values.xml */
static int get_value(const char *dir, const char *sName, char *out, size_t n)
{
	char path[4200], buf[16384], pattern[300], *p, *e, *o = out;
	FILE *f;
	size_t len;

	snprintf(path, sizeof path, "%s/values.xml", dir);
	if (!(f = fopen(path, "r"))) return 0;
	len = fread(buf, 1, sizeof buf - 1, f);
	fclose(f);
	buf[len] = 0;
	snprintf(pattern, sizeof pattern, "name=\"%s\"", sName);
	if (!(p = strstr(buf, pattern)) || !(p = strchr(p, '>')) || !(e = strstr(++p, "</value>"))) return 0;
	while (p < e && o < out + n - 1) {
		if (*p == '&') {
			if (!strncmp(p, "&amp;", 5)) { *o++ = '&'; p += 5; continue; }
			if (!strncmp(p, "&lt;", 4)) { *o++ = '<'; p += 4; continue; }
			if (!strncmp(p, "&gt;", 4)) { *o++ = '>'; p += 4; continue; }
			if (!strncmp(p, "&quot;", 6)) { *o++ = '"'; p += 6; continue; }
			if (!strncmp(p, "&apos;", 6)) { *o++ = '\''; p += 6; continue; }
		}
		*o++ = *p++;
	}
	*o = 0;
	return 1;
}

/* the process id in the service's lock file, if that process is alive; else 0 */
static pid_t running_pid(const char *dir)
{
	char path[4096];
	FILE *f;
	int pid = 0;

	snprintf(path, sizeof path, "%s/service.lock", dir);
	if (!(f = fopen(path, "r"))) return 0;
	if (fscanf(f, "%d", &pid) != 1) pid = 0;
	fclose(f);
	if (pid > 0 && kill(pid, 0) == 0) return pid;
	return 0;
}

int OpenSCManagerA(const char *lpMachineName, const char *lpDatabaseName, int dwDesiredAccess)
{
	char dir[4096];
	(void)lpDatabaseName; (void)dwDesiredAccess;
	if (lpMachineName && *lpMachineName) return 0;    /* only the local machine */
	key_dir(dir, sizeof dir, NULL);
	make_dirs(dir);
	return new_handle("");
}

int CreateServiceA(int hSCManager, const char *serviceName, const char *displayName, int desiredAccess,
	int serviceType, int startType, int errorControl, const char *binaryPathName, const char *loadOrderGroup,
	int tag, const char *dependencies, const char *serviceStartName, const char *password)
{
	char dir[4096], path[4200], num[16];
	FILE *f;
	(void)desiredAccess; (void)loadOrderGroup; (void)tag; (void)dependencies; (void)password;

	if (!handle_name(hSCManager, 1) || !serviceName || !*serviceName || strchr(serviceName, '/') || !binaryPathName) return 0;
	key_dir(dir, sizeof dir, serviceName);
	if (exists(dir)) return 0;    /* ERROR_SERVICE_EXISTS */
	make_dirs(dir);
	snprintf(path, sizeof path, "%s/values.xml", dir);
	if (!(f = fopen(path, "w"))) return 0;
	fputs("<values>\n", f);
	snprintf(num, sizeof num, "%d", serviceType); put_value(f, "Type", "int", num);
	snprintf(num, sizeof num, "%d", startType); put_value(f, "Start", "int", num);
	snprintf(num, sizeof num, "%d", errorControl); put_value(f, "ErrorControl", "int", num);
	put_value(f, "ImagePath", "string", binaryPathName);
	put_value(f, "DisplayName", "string", displayName ? displayName : serviceName);
	put_value(f, "ObjectName", "string", serviceStartName ? serviceStartName : "LocalSystem");
	fputs("</values>\n", f);
	fclose(f);
	return new_handle(serviceName);
}

int OpenServiceA(int hSCManager, const char *lpServiceName, int dwDesiredAccess)
{
	char dir[4096];
	(void)dwDesiredAccess;
	if (!handle_name(hSCManager, 1) || !lpServiceName || !*lpServiceName || strchr(lpServiceName, '/')) return 0;
	key_dir(dir, sizeof dir, lpServiceName);
	if (!exists(dir)) return 0;    /* ERROR_SERVICE_DOES_NOT_EXIST */
	return new_handle(lpServiceName);
}

/* Runs the ImagePath (a Windows command line: "program" args) as
 * mono-service -l:<key>/service.lock -d:<program's folder> -m:<name> program args */
int StartServiceA(int hService, int dwNumServiceArgs, const char *lpServiceArgVectors)
{
	const char *name = handle_name(hService, 0);
	char dir[4096], cmd[8192], lockarg[4200], dirarg[4200], namearg[300], *argv[64], *p, *slash;
	int argc = 0, fds[2], err = 0;
	pid_t child;
	(void)dwNumServiceArgs; (void)lpServiceArgVectors;

	if (!name) return 0;
	key_dir(dir, sizeof dir, name);
	if (!get_value(dir, "ImagePath", cmd, sizeof cmd)) return 0;
	if (running_pid(dir)) return 0;    /* ERROR_SERVICE_ALREADY_RUNNING */
	snprintf(lockarg, sizeof lockarg, "%s/service.lock", dir);
	unlink(lockarg);    /* a stale lock of a service that has ended */
	snprintf(lockarg, sizeof lockarg, "-l:%s/service.lock", dir);
	snprintf(namearg, sizeof namearg, "-m:%s", name);

	argv[argc++] = "mono-service";
	argv[argc++] = lockarg;
	argv[argc++] = dirarg;
	argv[argc++] = namearg;
	for (p = cmd; *p && argc < 62; ) {
		while (*p == ' ') p++;
		if (!*p) break;
		if (*p == '"') {
			argv[argc++] = ++p;
			while (*p && *p != '"') p++;
		} else {
			argv[argc++] = p;
			while (*p && *p != ' ') p++;
		}
		if (*p) *p++ = 0;
	}
	argv[argc] = NULL;
	if (argc < 5) return 0;
	for (p = argv[4]; *p; p++) if (*p == '\\') *p = '/';    /* the program's Windows path */
	snprintf(dirarg, sizeof dirarg, "-d:%s", argv[4]);
	if ((slash = strrchr(dirarg, '/')) && slash > dirarg + 3) *slash = 0; else snprintf(dirarg, sizeof dirarg, "-d:.");

	/* double fork: the service is nobody's child; exec failure comes back through the pipe */
	if (pipe2(fds, O_CLOEXEC) != 0) return 0;
	child = fork();
	if (child < 0) { close(fds[0]); close(fds[1]); return 0; }
	if (child == 0) {
		if (fork() == 0) {
			int fd, devnull = open("/dev/null", O_RDWR);
			setsid();
			dup2(devnull, 0); dup2(devnull, 1); dup2(devnull, 2);
			for (fd = 3; fd < 4096; fd++) if (fd != fds[1]) close(fd);
			execvp(argv[0], argv);
			err = errno;
			if (write(fds[1], &err, sizeof err) < 0) _exit(127);
			_exit(127);
		}
		_exit(0);
	}
	close(fds[1]);
	waitpid(child, NULL, 0);
	if (read(fds[0], &err, sizeof err) != sizeof err) err = 0;
	close(fds[0]);
	return err == 0;
}

int ControlService(int hService, int dwControl, SERVICE_STATUS *lpServiceStatus)
{
	const char *name = handle_name(hService, 0);
	char dir[4096];
	pid_t pid;

	if (!name || dwControl != SERVICE_CONTROL_STOP) return 0;
	key_dir(dir, sizeof dir, name);
	pid = running_pid(dir);
	if (lpServiceStatus) {
		memset(lpServiceStatus, 0, sizeof *lpServiceStatus);
		lpServiceStatus->dwServiceType = SERVICE_WIN32_OWN_PROCESS;
		lpServiceStatus->dwCurrentState = pid ? SERVICE_STOP_PENDING : SERVICE_STOPPED;
	}
	if (!pid) return 0;    /* ERROR_SERVICE_NOT_ACTIVE */
	return kill(pid, SIGTERM) == 0;
}

int DeleteService(int hService)
{
	const char *name = handle_name(hService, 0);
	char dir[4096], path[4200];

	if (!name) return 0;
	key_dir(dir, sizeof dir, name);
	snprintf(path, sizeof path, "%s/values.xml", dir);
	unlink(path);
	snprintf(path, sizeof path, "%s/service.lock", dir);
	unlink(path);
	return rmdir(dir) == 0;
}

int CloseServiceHandle(int hSCObject)
{
	int ok = 0;
	pthread_mutex_lock(&lock);
	if (hSCObject >= 1 && hSCObject <= MAX_HANDLES && handles[hSCObject - 1].used) {
		handles[hSCObject - 1].used = 0;
		ok = 1;
	}
	pthread_mutex_unlock(&lock);
	return ok;
}
